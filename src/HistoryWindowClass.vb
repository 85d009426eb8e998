Public Class HistoryWindowClass

    Inherits WindowClass


    ''' <summary>
    ''' Subpart ids returned by AddSubPart; dostuff and dostuffonlyslider remove a subpart only when
    ''' its id is above zero, so zero marks a subpart that was never added.
    ''' </summary>
    Private Info1Id As Integer
    Private info2id As Integer
    Private info3id As Integer
    Private mapid As Integer
    Private info4id As Integer
    Private info5id As Integer
    Private info6id As Integer
    Private ExitId As Integer
    Private MapListObj As ListClass
    Private ViewAntiCapId As Integer
    Private ViewAntiCapTextId As Integer
    Private ViewAntiCap2Id As Integer
    Private ViewAntiCapText2Id As Integer
    Private ViewAntiCap3Id As Integer
    Private ViewAntiCapText3Id As Integer
    Private ViewHistoryId As Integer
    Private ViewHistoryTextId As Integer
    Private ViewSupplyId As Integer
    Private ViewSupplyTextId As Integer
    Private Slider1Id As Integer

    ''' <summary>
    ''' StartStep stays -1 when the replayed regime has no recorded steps, and then no step slider
    ''' is shown; once steps exist or autoplay advances, it becomes 1.
    ''' </summary>
    Private StartStep As Integer = -1
    ''' <summary>
    ''' EndStep is the total step count from GetRegimeHistoryTotSteps; during autoplay with a human
    ''' watching it is refreshed on each tick, because the opponent keeps recording new steps.
    ''' </summary>
    Private EndStep As Integer = 0
    Private TotStep As Integer = -1
    ''' <summary>
    ''' Curstep counts how many distinct step numbers have been applied since the last StartSit, so
    ''' 0 means the starting snapshot is shown.
    ''' </summary>
    Private Curstep As Integer = 0

    ''' <summary>
    ''' RealStepNr is the step number Forward has consumed up to; Forward applies only records whose
    ''' StepNr is greater than it.
    ''' </summary>
    Private RealStepNr As Integer

    ''' <summary>
    ''' Time of the last redraw or step, compared with Now in handleTimer to pace autoplay and
    ''' refreshes.
    ''' </summary>
    Private showtime As Date

    Private OptionsListId As Integer
    Private OptionsListObj As ListClass

    Private OptionsList2Id As Integer
    Private OptionsList2Obj As ListClass


    Private MiniMapId As Integer
    Private AutoPlayID As Integer
    Private AutoPlay As Boolean

    Private SpecialId As Integer
    Private SpecialTextId As Integer
    Private detail1 As Integer
    Private detail2 As Integer

    ''' <summary>
    ''' HumanPlayer is -1 unless the constructor finds the single human regime while the AI is being
    ''' watched; many branches switch between plain replay and AI-watch mode on this value.
    ''' </summary>
    Private HumanPlayer As Integer = -1
    ''' <summary>
    ''' Turny is the regime whose history is replayed, read by StartSit and Forward.
    ''' </summary>
    Private Turny As Integer

    Private detailnr As Integer
    Private SkipId As Integer

    ''' <summary>
    ''' Regime of the most recent record Forward applied; the Next Regime button compares it to
    ''' detect a change of side.
    ''' </summary>
    Private lastregime As Integer

    ''' <summary>
    ''' Chooses the regime to replay, loads its starting snapshot and, when a step position was
    ''' saved earlier, replays up to it before building the controls.
    ''' </summary>
    Sub New(ByRef tGame As GameClass, Optional ByVal screenbitmap As System.Drawing.Bitmap = Nothing, Optional ByVal sx As Integer = -1, Optional ByVal sy As Integer = -1)
        MyBase.New(tGame, 1024, 265, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy)

        detailnr = game.EditObj.MapSelected

        ' By default the history of the regime whose turn it is gets replayed.
        Turny = game.Data.Turn
        game.EditObj.MiniMap = New System.Drawing.Bitmap(1, 1)

        ' With exactly one human regime and TempAIWatch set, the screen watches the AI: it replays
        ' the human's history and autoplays. Example: regimes 0 and 2 are AI and regime 1 is
        ' human, so the loop stops at j = 1 and sets HumanPlayer = Turny = 1.
        If game.HandyFunctionsObj.GetHumanPlayers = 1 And game.EditObj.TempAIWatch Then
            For j = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(j).AI = False Then
                    HumanPlayer = j
                    Turny = j
                    AutoPlay = True
                    game.EditObj.AIMoving = True
                    Exit For
                End If
            Next

        End If

        ' TempAIWatch is cleared here, so AI-watch mode is chosen only on the first construction
        ' after it is set.
        game.EditObj.TempAIWatch = False
        game.EditObj.HumanPlayer = Me.HumanPlayer
        game.EditObj.OrderType = 26
        showtime = Now

        game.EditObj.HisInfoString = ""
        game.EditObj.HisLossCounter = -1


        ' HistoryStepCounter is an upper index, so -1 means an empty history; StartStep and
        ' EndStep then keep their defaults of -1 and 0.
        If game.Data.RegimeObj(Turny).HistoryStepCounter > -1 Then
            StartStep = 1
            EndStep = game.HandyFunctionsObj.GetRegimeHistoryTotSteps(Turny)

        End If
        ' StartSit has to come before Forward, because Forward writes into the His* arrays that
        ' StartSit sizes and fills.
        Me.StartSit()

        ' handleTimer stores Curstep in LastHistoryStep before it ends the turn; replaying that
        ' many steps here puts the view back at the same step. The value is then reset to -1 so it
        ' is used only once.
        If game.EditObj.LastHistoryStep > 0 Then

            Forward(game.EditObj.LastHistoryStep)
            Curstep = game.EditObj.LastHistoryStep
            game.EditObj.LastHistoryStep = -1
        End If


        dostuff()

    End Sub
    ''' <summary>
    ''' Resets the replay to the regime's starting snapshot. The His* arrays, one entry per map, are
    ''' filled from Clone() of the regime's History* arrays, and Forward later writes each recorded
    ''' hex change into these His* arrays. All battle display state is cleared, so rewinding means
    ''' StartSit followed by Forward(n).
    ''' </summary>
    Sub StartSit()

        ReDim game.EditObj.HisForce(game.Data.MapCounter)
        ReDim game.EditObj.HisSFType(game.Data.MapCounter)
        ReDim game.EditObj.HisOwner(game.Data.MapCounter)
        ReDim game.EditObj.HisHis(game.Data.MapCounter)
        ReDim game.EditObj.HisDepth(game.Data.MapCounter)
        For i = 0 To game.Data.MapCounter
            game.EditObj.HisForce(i) = game.Data.RegimeObj(Turny).HistoryForce(i).Clone()
            game.EditObj.HisSFType(i) = game.Data.RegimeObj(Turny).HistorySFType(i).Clone()
            game.EditObj.HisOwner(i) = game.Data.RegimeObj(Turny).HistoryOwner(i).Clone()
            game.EditObj.HisHis(i) = game.Data.RegimeObj(Turny).HistoryHis(i).Clone()
            game.EditObj.HisDepth(i) = game.Data.RegimeObj(Turny).HistoryDepth(i).Clone()


        Next

        ' Setting RealStepNr one below the first record's StepNr makes Forward's "StepNr >
        ' RealStepNr" test include that first record. Example: the first StepNr is 1, so
        ' RealStepNr becomes 0.
        If game.Data.RegimeObj(Turny).HistoryStepCounter > -1 Then
            RealStepNr = game.Data.RegimeObj(Turny).HistoryStep(0).StepNr - 1

        End If

        game.EditObj.HisHotX = -1
        game.EditObj.HisHotY = -1
        game.EditObj.HisHotMap = -1
        game.EditObj.HisLossCounter = -1

        ' Loss arrays are shrunk to one slot, and HisLossCounter = -1 marks them empty; dostuff
        ' reads them only when the counter is above -1.
        ReDim game.EditObj.HisLossAttacker(0)
        ReDim game.EditObj.HisLossDEAD(0)
        ReDim game.EditObj.HisLossOK(0)
        ReDim game.EditObj.HisLossSFType(0)
        game.EditObj.HisRegimeWon = -1
        game.EditObj.HisAttackType = -1
        game.EditObj.TempCoordList = New CoordList


    End Sub
    ''' <summary>
    ''' Applies the next steps distinct step numbers after RealStepNr. Each step can span several
    ''' consecutive records with the same StepNr, and all of them are applied. Example: with
    ''' RealStepNr 4, records numbered 5, 5, 6 and steps = 1, both records numbered 5 are applied.
    ''' At the record numbered 6, count reaches 2, RealStepNr becomes 5 and the loop stops. The
    ''' selected hex, map and scroll corner also move to follow the changes.
    ''' </summary>
    Sub Forward(ByVal steps As Integer)
        Dim lastnum As Integer = -1

        Dim step2 As HistoryStepClass
        Dim h As Coordinate
        Dim count As Integer = 0
        Dim mapchange As Integer
        ' Battle display state is cleared at the start of every call, so after Forward returns
        ' HisAttackType > -1 only when one of the steps it applied held an attack; the Next Battle
        ' loop depends on this.
        game.EditObj.HisHotX = -1
        game.EditObj.HisHotY = -1
        game.EditObj.HisHotMap = -1

        ReDim game.EditObj.HisLossAttacker(0)
        ReDim game.EditObj.HisLossDEAD(0)
        ReDim game.EditObj.HisLossOK(0)
        ReDim game.EditObj.HisLossSFType(0)

        game.EditObj.HisLossCounter = -1
        game.EditObj.HisRegimeWon = -1
        game.EditObj.HisLossDefReg = -1
        game.EditObj.HisLossAttReg = -1
        game.EditObj.HisInfoString = ""
        game.EditObj.HisAttackType = -1
        ' The previously selected hex is added to TempCoordList so it appears in the set of
        ' changed coordinates.
        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
        mapchange = 0
        For j = 0 To game.Data.RegimeObj(Turny).HistoryStepCounter
            step2 = game.Data.RegimeObj(Turny).HistoryStep(j)
            ' Records at or before RealStepNr were already applied and are skipped.
            If step2.StepNr > RealStepNr Then


                ' The first record of each new step number clears the battle info left from the
                ' previous step, so a battle shows only while its own step is current.
                If step2.StepNr <> lastnum Then
                    count = count + 1
                    lastnum = step2.StepNr
                    If count > steps Then
                        ' Stopping one below this record's StepNr makes the next call start with
                        ' this unapplied step.
                        RealStepNr = step2.StepNr - 1
                        Exit For
                    End If
                    game.EditObj.HisLossCounter = -1
                    game.EditObj.HisRegimeWon = -1
                    game.EditObj.HisLossDefReg = -1
                    game.EditObj.HisLossAttReg = -1
                    game.EditObj.HisInfoString = ""
                    game.EditObj.HisAttackType = -1
                Else
                    If count > steps Then
                        RealStepNr = step2.StepNr - 1
                        Exit For
                    End If
                End If


                lastregime = step2.Regime
                ' Writes the record's hex values into the replay arrays indexed by map, then x and
                ' y.
                game.EditObj.HisForce(step2.Map).Value(step2.X, step2.Y) = step2.Force
                game.EditObj.HisSFType(step2.Map).Value(step2.X, step2.Y) = step2.SFType
                game.EditObj.HisOwner(step2.Map).Value(step2.X, step2.Y) = step2.Ownership
                game.EditObj.HisHis(step2.Map).Value(step2.X, step2.Y) = step2.His
                game.EditObj.HisDepth(step2.Map).Value(step2.X, step2.Y) = step2.Depth

                ' The changed hex and each of its six on-map neighbours are added to
                ' TempCoordList.
                game.EditObj.TempCoordList.AddCoord(step2.X, step2.Y, step2.Map)
                For k = 1 To 6
                    h = game.HandyFunctionsObj.HexNeighbour(step2.X, step2.Y, step2.Map, k)
                    If h.onmap = True Then game.EditObj.TempCoordList.AddCoord(h.x, h.y, h.map)
                Next
                game.SelectX = step2.X
                game.SelectY = step2.Y
                ' Scrolling resets to the corner on a map switch, and mapchange later discards the
                ' coordinates gathered so far.
                If game.EditObj.MapSelected <> step2.Map Then
                    game.EditObj.MapSelected = step2.Map
                    game.CornerX = 0
                    game.CornerY = 0
                    mapchange = 1
                End If

                ' An empty InfoString does not overwrite text set by an earlier record of the same
                ' step.
                If Len(step2.InfoString) > 0 Then
                    game.EditObj.HisInfoString = step2.InfoString


                End If
                ' A record with AttackOtherType > -1 is a battle. Its hex becomes the hot spot,
                ' and its six AttackDirection values are copied into HisNeighbour.
                If step2.AttackOtherType > -1 Then
                    game.EditObj.HisHotX = step2.X
                    game.EditObj.HisHotY = step2.Y
                    game.EditObj.HisHotMap = step2.Map
                    game.EditObj.HisNeighbour = New Neighbours
                    For k = 0 To 5
                        game.EditObj.HisNeighbour.data(k) = step2.AttackDirection(k)

                    Next
                    game.EditObj.HisAttackType = step2.AttackOtherType
                End If

                ' LossCounter is an upper index, so LossCounter = 2 means three loss entries are
                ' copied.
                If step2.LossCounter > -1 Then
                    ReDim game.EditObj.HisLossAttacker(step2.LossCounter)
                    ReDim game.EditObj.HisLossDEAD(step2.LossCounter)
                    ReDim game.EditObj.HisLossOK(step2.LossCounter)
                    ReDim game.EditObj.HisLossSFType(step2.LossCounter)
                    game.EditObj.HisLossCounter = step2.LossCounter
                    For k = 0 To step2.LossCounter
                        game.EditObj.HisLossAttacker(k) = step2.LossAttacker(k)
                        game.EditObj.HisLossDEAD(k) = step2.LossDEAD(k)
                        game.EditObj.HisLossOK(k) = step2.LossOK(k)
                        game.EditObj.HisLossSFType(k) = step2.LossSFType(k)

                    Next
                    game.EditObj.HisRegimeWon = step2.LossRegimeWin
                    game.EditObj.HisLossAttReg = step2.LossAttReg
                    game.EditObj.HisLossDefReg = step2.LossDefReg
                End If

            End If
            step2 = Nothing
        Next
        ' When the records ran out before the next unapplied step was found, every record up to
        ' lastnum has been applied.
        If count <= steps And lastnum > -1 Then RealStepNr = lastnum


        ' After the loop, the selection is set to the last battle hex if any battle was seen;
        ' otherwise it stays on the last changed hex.
        If game.EditObj.HisHotX > -1 And game.EditObj.HisHotY > -1 Then
            game.SelectX = game.EditObj.HisHotX
            game.SelectY = game.EditObj.HisHotY
            game.EditObj.MapSelected = game.EditObj.HisHotMap
        End If

        Dim mapchange2 As Integer
        Dim p As Integer
        Dim q As Integer
        ' p and q are the visible map size in hexes, taken as 53 by 48 pixels per hex. Assigning
        ' the Double quotient to an Integer rounds it; for example, a ScreenWidth of 1024 gives p
        ' = 19.
        p = game.ScreenWidth / 53
        q = (game.ScreenHeight - 200) / 48

        mapchange2 = 0
        ' mapchange2 is set when the selection lies within two hexes of any visible edge, which
        ' makes the view scroll.
        If game.SelectX <= game.CornerX + 1 Then
            mapchange2 = 1
        End If
        If game.SelectY <= game.CornerY + 1 Then
            mapchange2 = 1
        End If
        If game.SelectX >= game.CornerX + p - 2 Then
            mapchange2 = 1
        End If
        If game.SelectY >= game.CornerY + q - 2 Then
            mapchange2 = 1
        End If
        If mapchange = 1 Then game.EditObj.TempCoordList = New CoordList
        If mapchange2 = 1 Then
            game.EditObj.TempCoordList = New CoordList
            ' The corner is placed so the selection is centred. It moves only when the new corner
            ' is more than 3 hexes away, which keeps small movements from making the view jump.
            p = game.SelectX - p / 2
            q = game.SelectY - q / 2
            If 0 > p Then p = 0
            If 0 > q Then q = 0
            If Math.Abs(game.CornerX - p) > 3 Then game.CornerX = p
            If Math.Abs(game.CornerY - q) > 3 Then game.CornerY = q
            If p = 0 And game.CornerX > 0 Then game.CornerX = 0
            If q = 0 And game.CornerY > 0 Then game.CornerY = 0

            Dim y1, y0 As Integer
            ' The usable height is recomputed with a 265 pixel band taken off the screen, or 365
            ' in round 0, before the corner is clamped.
            y1 = 265
            If game.Data.Round = 0 Then y1 = y1 + 100
            y0 = 0
            p = (game.ScreenWidth - y0) / 53
            q = (game.ScreenHeight - y1) / 48

            Dim destx, desty As Integer
            destx = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - game.CornerX
            desty = game.Data.MapObj(game.EditObj.MapSelected).MapHeight - game.CornerY
            ' When fewer columns or rows remain past the corner than fit on screen, the corner is
            ' pulled back so the view ends at the map edge. The final checks keep it from going
            ' negative on maps smaller than the screen.
            If p > destx Then game.CornerX = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - p + 2
            If q > desty Then game.CornerY = game.Data.MapObj(game.EditObj.MapSelected).MapHeight - q + 1

            If game.CornerX < 0 Then game.CornerX = 0
            If game.CornerY < 0 Then game.CornerY = 0

        End If

    End Sub
    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub
    ''' <summary>
    ''' A lighter refresh than dostuff that rebuilds only the step slider and the back button.
    ''' handleTimer uses it while the AI runs, so the slider range can grow without the whole panel
    ''' being redrawn.
    ''' </summary>
    Sub dostuffonlyslider()

        If Slider1Id > 0 Then RemoveSubPart(Slider1Id)
        If Me.ExitId > 0 Then RemoveSubPart(ExitId)
        ' The label uses Max(Curstep, EndStep) because autoplay can advance Curstep one step past
        ' EndStep when the AI has finished.
        If StartStep > -1 Then Me.Slider1Id = AddSubPart(New NumberSliderSubPartClass2(game, "Step", " of " & Str(Math.Max(Curstep, EndStep)), 180, 0, EndStep, Curstep, False, 1, OwnBitmap, 5, 50), 5, 50, 180, 40, 0)

        ' While a human watches and the AI thread is running, the back button is left out, so the
        ' screen can't be closed during the AI's move.
        If HumanPlayer = -1 Or game.AIThreadRunning = False Then

            Me.ExitId = AddSubPart(New SteveButtonPartClass(game.BACKBUTTON, Nothing, "", OwnBitmap, 5, 10), 5, 10, 35, 35, 1)

        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the whole panel from the current replay state. Every existing subpart is removed,
    ''' the background is cleared, and then the controls are added: minimap, map list, title,
    ''' slider, navigation buttons, and either AI progress, battle losses or info text. Every
    ''' handler calls it after changing Curstep or AutoPlay, so the controls always match those
    ''' fields.
    ''' </summary>
    Sub dostuff()
        If Info1Id > 0 Then RemoveSubPart(Info1Id)
        If info2id > 0 Then RemoveSubPart(info2id)
        If info3id > 0 Then RemoveSubPart(info3id)
        If info4id > 0 Then RemoveSubPart(info4id)
        If info5id > 0 Then RemoveSubPart(info5id)
        If info6id > 0 Then RemoveSubPart(info6id)
        If SpecialId > 0 Then RemoveSubPart(SpecialId)
        If SpecialTextId > 0 Then RemoveSubPart(SpecialTextId)


        If Slider1Id > 0 Then RemoveSubPart(Slider1Id)
        If Me.ExitId > 0 Then RemoveSubPart(ExitId)

        If ViewAntiCapId > 0 Then RemoveSubPart(ViewAntiCapId)
        If ViewAntiCapTextId > 0 Then RemoveSubPart(ViewAntiCapTextId)

        If ViewHistoryId > 0 Then RemoveSubPart(ViewHistoryId)
        If ViewHistoryTextId > 0 Then RemoveSubPart(ViewHistoryTextId)


        If ViewAntiCap2Id > 0 Then RemoveSubPart(ViewAntiCap2Id)
        If ViewAntiCapText2Id > 0 Then RemoveSubPart(ViewAntiCapText2Id)
        If ViewAntiCap3Id > 0 Then RemoveSubPart(ViewAntiCap3Id)
        If ViewAntiCapText3Id > 0 Then RemoveSubPart(ViewAntiCapText3Id)

        If OptionsListId > 0 Then RemoveSubPart(OptionsListId)
        If OptionsList2Id > 0 Then RemoveSubPart(OptionsList2Id)

        If ViewSupplyId > 0 Then RemoveSubPart(ViewSupplyId)
        If ViewSupplyTextId > 0 Then RemoveSubPart(ViewSupplyTextId)
        If MiniMapId > 0 Then RemoveSubPart(MiniMapId)
        If AutoPlayID > 0 Then RemoveSubPart(AutoPlayID)

        If SkipId > 0 Then RemoveSubPart(SkipId)
        Me.NewBackGroundAndClearAll(1024, 265)

        If mapid > 0 Then RemoveSubPart(mapid)


        Dim mygraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(OwnBitmap)


        game.EditObj.HumanPlayer = Me.HumanPlayer

        ' The minimap is drawn with a black one pixel frame and a white frame outside it.
        Me.MiniMapId = AddSubPart(New MiniMapPartClass(game, True, 200, 150, False, False, -1, -1, 0, Me.HumanPlayer), 5, 95, 200, 150, 0)
        DrawMod.DrawRectangle(mygraphics, 5 - 1, 95 - 1, 200 + 2, 150 + 2, 0, 0, 0, 255, 1)
        DrawMod.DrawRectangle(mygraphics, 5 - 2, 95 - 2, 200 + 4, 150 + 4, 255, 255, 255, 255, 1)
        mygraphics.Dispose()

        ' A map list appears only when there are at least two maps (MapCounter > 0).
        If game.Data.MapCounter > 0 Then
            Dim dowrite As Integer
            Dim selectme As Integer = -1
            Dim y As Integer = -1
            Dim mystring As String
            Me.MapListObj = New ListClass
            For j = 0 To game.Data.MapCounter
                dowrite = 0

                ' A map is listed in round 0, when it can be seen, or when the shroud is off.
                If game.Data.Round = 0 Then dowrite = 1
                If game.Data.MapObj(j).CanSee = True Then dowrite = 1
                If game.Data.ShrowdOn = False Then dowrite = 1

                If dowrite = 1 Then
                    y = y + 1

                    mystring = game.Data.MapObj(j).Name
                    MapListObj.add(mystring, j)
                    ' selectme is the row index in the list, not the map index, because hidden
                    ' maps are skipped. Example: if map 1 is hidden and map 2 is selected,
                    ' selectme is 1.
                    If game.EditObj.MapSelected = j Then selectme = y
                End If
            Next

            Me.mapid = AddSubPart(New ListSubPartClass(MapListObj, 6, 180, selectme, game, False, "Maps", True, True, 0, False, 50, True, OwnBitmap, 220, 95), 220, 95, 120, 144, 0)

        End If
        If HumanPlayer = -1 Or game.AIThreadRunning = False Then

            Me.ExitId = AddSubPart(New SteveButtonPartClass(game.BACKBUTTON, Nothing, "", OwnBitmap, 5, 10), 5, 10, 35, 35, 1)

        End If
        If game.AIRunning = True Or game.AIThreadRunning Then
            Me.info2id = AddSubPart(New TextPartClass("AI Playing!", New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 200, 27, False, -1, "", True, True, -1, False), 45, 14, 160, 27, 0)
        ElseIf game.AIRunning = False And game.AIThreadRunning = False And game.EditObj.AIMoving Then
            Me.info2id = AddSubPart(New TextPartClass("AI Finished!", New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 200, 27, False, -1, "", True, True, -1, False), 45, 14, 160, 27, 0)
        Else
            Me.info2id = AddSubPart(New TextPartClass("History Screen", New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 200, 27, False, -1, "", True, False, -1, False), 45, 14, 160, 27, 0)
        End If

        If StartStep > -1 Then Me.Slider1Id = AddSubPart(New NumberSliderSubPartClass2(game, "Step", " of " & Str(Math.Max(Curstep, EndStep)), 180, 0, EndStep, Curstep, False, 1, OwnBitmap, 5, 50), 5, 50, 180, 40, 0)

        ' The usage hint appears only before any step has been applied.
        If Curstep = 0 Then

            Me.info3id = AddSubPart(New TextPartClass("Viewing History, Use Slider to view", New Font("Times New Roman", 16, FontStyle.Regular, GraphicsUnit.Pixel), 490, 20, True), 410, 40, 490, 20, 0)

        End If
        ' At the end of the history the button is Back, which rewinds. Before the end it is Next
        ' Battle, and Next Regime is added under it.
        If Curstep >= EndStep Then
            Me.SpecialId = AddSubPart(New TextButtonPartClass("Back", 100, "", OwnBitmap, 220, 50), 220, 50, 100, 35, 1)
        Else
            Me.SpecialId = AddSubPart(New TextButtonPartClass("Next Battle", 100, "", OwnBitmap, 220, 50), 220, 50, 100, 35, 1)
            Me.SkipId = AddSubPart(New TextButtonPartClass("Next Regime", 100, "", OwnBitmap, 220, 90), 220, 90, 100, 35, 1)

        End If
        If AutoPlay = False Then

            Me.AutoPlayID = AddSubPart(New TextButtonPartClass("Play", 60, "Click to start Autoplay [shortkey P]", OwnBitmap, 330, 50), 330, 50, 60, 35, 1)
        Else
            Me.AutoPlayID = AddSubPart(New TextButtonPartClass("Stop", 60, "Click to pause Autoplay [shortkey P]", OwnBitmap, 330, 50), 330, 50, 60, 35, 1)
        End If

        ' While the AI runs and the replay has caught up, AI progress is shown in place of battle
        ' details. The percentage is Now / Max * 100, for example 30 of 120 gives 25, and Max > 0
        ' prevents a division by zero.
        If (game.AIRunning = True Or game.AIThreadRunning = True) And (Curstep >= EndStep) Then
            If IsNothing(game.EditObj.TempAIString) = False And game.EditObj.AIProgressMax > 0 Then

                Me.info5id = AddSubPart(New TextPartClass(game.EditObj.TempAIString, New Font("Arial", 19, FontStyle.Bold, GraphicsUnit.Pixel), 600, 20, True, -1, "", True, False, CInt(game.EditObj.AIProgressNow / game.EditObj.AIProgressMax * 100), False), 400, 25, 600, 20, 0)
            End If
        ElseIf game.EditObj.HisLossCounter > -1 Then


            OptionsListObj = New ListClass
            Dim dummy As String
            ' Header row. Names start at column 0, START at column 24 and LOSS at column 30, and
            ' data rows are padded to the same columns.
            dummy = "TYPE"
            dummy = dummy & Space(24 - Len(dummy))
            dummy = dummy & "START"
            dummy = dummy & Space(30 - Len(dummy))
            dummy = dummy & "LOSS"

            OptionsListObj.add(dummy, -1)
            Dim t1, t2, t3 As Integer

            ' Attacker rows are the entries with HisLossAttacker = 1. START is OK + DEAD and LOSS
            ' is DEAD, both multiplied by the subformation type's Ratio when it is positive.
            ' Example: OK 3, DEAD 2, Ratio 10 gives START 50 and LOSS 20.
            For x = 0 To game.EditObj.HisLossCounter
                If game.EditObj.HisLossAttacker(x) = 1 Then
                    t3 = game.EditObj.HisLossSFType(x)
                    t1 = game.EditObj.HisLossOK(x) + game.EditObj.HisLossDEAD(x)
                    If game.Data.SFTypeObj(t3).Ratio > 0 Then t1 = t1 * game.Data.SFTypeObj(t3).Ratio
                    t2 = game.EditObj.HisLossDEAD(x)
                    If game.Data.SFTypeObj(t3).Ratio > 0 Then t2 = t2 * game.Data.SFTypeObj(t3).Ratio
                    dummy = game.Data.SFTypeObj(t3).Name
                    ' Names are cut to 20 characters so they stay inside the 24 column name field.
                    If Len(dummy) > 20 Then dummy = Left(dummy, 20)
                    dummy = dummy & Space(24 - Len(dummy))
                    dummy = dummy & Trim(Str(t1))
                    dummy = dummy & Space(30 - Len(dummy))
                    dummy = dummy & Trim(Str(t2))
                    OptionsListObj.add(dummy, -1)
                End If
            Next

            Me.OptionsListId = AddSubPart(New ListSubPartClass(OptionsListObj, 8, 290, -1, game, True, "ATTACKER: " & UCase(game.Data.RegimeObj(game.EditObj.HisLossAttReg).Name), True, True, 0, False, 50, True, OwnBitmap, 410, 55), 410, 55, 290, 176, 0)

            OptionsList2Obj = New ListClass
            dummy = "TYPE"
            dummy = dummy & Space(24 - Len(dummy))
            dummy = dummy & "START"
            dummy = dummy & Space(30 - Len(dummy))
            dummy = dummy & "LOSS"

            OptionsList2Obj.add(dummy, -1)
            For x = 0 To game.EditObj.HisLossCounter
                ' Defender rows use the same layout, taken from the entries with HisLossAttacker =
                ' 0.
                If game.EditObj.HisLossAttacker(x) = 0 Then
                    t3 = game.EditObj.HisLossSFType(x)
                    t1 = game.EditObj.HisLossOK(x) + game.EditObj.HisLossDEAD(x)
                    t2 = game.EditObj.HisLossDEAD(x)
                    If game.Data.SFTypeObj(t3).Ratio > 0 Then t1 = t1 * game.Data.SFTypeObj(t3).Ratio
                    If game.Data.SFTypeObj(t3).Ratio > 0 Then t2 = t2 * game.Data.SFTypeObj(t3).Ratio
                    dummy = game.Data.SFTypeObj(t3).Name
                    If Len(dummy) > 20 Then dummy = Left(dummy, 20)
                    dummy = dummy & Space(24 - Len(dummy))
                    dummy = dummy & Trim(Str(t1))
                    dummy = dummy & Space(30 - Len(dummy))
                    dummy = dummy & Trim(Str(t2))
                    OptionsList2Obj.add(dummy, -1)
                End If
            Next


            ' A negative defender regime has no RegimeObj entry, so a fixed label is shown in
            ' place of a name.
            If game.EditObj.HisLossDefReg < 0 Then
                Me.OptionsList2Id = AddSubPart(New ListSubPartClass(OptionsList2Obj, 8, 290, -1, game, True, "DEFENDER: NEUTRAL?", True, True, 0, False, 50, True, OwnBitmap, 710, 55), 710, 55, 290, 176, 0)
            Else
                Me.OptionsList2Id = AddSubPart(New ListSubPartClass(OptionsList2Obj, 8, 290, -1, game, True, "DEFENDER: " & UCase(game.Data.RegimeObj(game.EditObj.HisLossDefReg).Name), True, True, 0, False, 50, True, OwnBitmap, 710, 55), 710, 55, 290, 176, 0)
            End If
            Dim mystring As String

            ' Known attack type codes are turned into a headline, and any other code keeps the
            ' generic text.
            mystring = "AN ATTACK"

            If game.EditObj.HisAttackType = 2 Then mystring = "LAND ATTACK"
            If game.EditObj.HisAttackType = 12 Then mystring = "SEA ATTACK"
            If game.EditObj.HisAttackType = 11 Then mystring = "LAND ARTILLERY"
            If game.EditObj.HisAttackType = 13 Then mystring = "SEA ARTILLERY"
            If game.EditObj.HisAttackType = 14 Then mystring = "AIRSTRIKE"
            If game.EditObj.HisAttackType = 15 Then mystring = "BOMBING RUN"
            If game.EditObj.HisAttackType = 21 Then mystring = "AMPHIBIOUS ATTACK"
            If game.EditObj.HisAttackType = 19 Then mystring = "PARADROP ATTACK"
            If game.EditObj.HisAttackType = 42 Then mystring = "AIRLIFT"
            If game.EditObj.HisAttackType = 17 Then mystring = "ANTICAP DOGFIGHT"
            If game.EditObj.HisAttackType = 31 Then mystring = "ATTACK"

            ' HisRegimeWon = -1 means the step recorded no winner, so only the attack name is
            ' shown. Otherwise the headline says whether the winner was the defender.
            If game.EditObj.HisRegimeWon = -1 Then
                Me.info5id = AddSubPart(New TextPartClass(mystring, New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel), 600, 15, True, -1, "", True), 400, 15, 600, 15, 0)
                If Len(game.EditObj.HisInfoString) > 0 Then
                    Me.info6id = AddSubPart(New TextPartClass(game.EditObj.HisInfoString, New Font("Times New Roman", 11, FontStyle.Regular, GraphicsUnit.Pixel), 600, 12, True), 400, 30, 600, 12, 0)

                End If
            Else
                If game.EditObj.HisRegimeWon = game.EditObj.HisLossDefReg Then
                    dummy = mystring & ": DEFENDER STOOD FIRM"
                Else
                    dummy = mystring & " ATTACKER WAS VICTORIOUS"

                End If
                Me.info5id = AddSubPart(New TextPartClass(dummy, New Font("Arial Black", 16, FontStyle.Bold, GraphicsUnit.Pixel), 600, 15, True, -1, "", True), 400, 15, 600, 15, 0)
                If Len(game.EditObj.HisInfoString) > 0 Then
                    Me.info6id = AddSubPart(New TextPartClass(game.EditObj.HisInfoString, New Font("Times New Roman", 11, FontStyle.Regular, GraphicsUnit.Pixel), 600, 12, True), 400, 30, 600, 12, 0)
                End If

            End If

        ElseIf Len(game.EditObj.HisInfoString) > 0 Then
            Me.info5id = AddSubPart(New TextPartClass(game.EditObj.HisInfoString, New Font("Times New Roman", 19, FontStyle.Bold, GraphicsUnit.Pixel), 600, 20, True), 400, 25, 600, 20, 0)

        End If

    End Sub

    ''' <summary>
    ''' Handles Escape (27), which leaves the screen, and P (80), which toggles autoplay. All keys
    ''' are ignored while the current turn belongs to an AI regime, and any exception inside is
    ''' swallowed.
    ''' </summary>
    Overrides Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        HandleKeyPress = New WindowReturnClass
        If game.Data.RegimeObj(game.Data.Turn).AI = True Then Exit Function
        Try
            If nr = 27 Then
                game.EditObj.TempCoordList = New CoordList
                ' The command sent depends on RuleVar(839). The Exit button sends the same command
                ' when no human is watching.
                If game.Data.RuleVar(839) = 0 Then
                    HandleKeyPress.AddCommand(3, 3)
                Else
                    HandleKeyPress.AddCommand(3, 11)

                End If
                game.EditObj.OrderType = 0
                HandleKeyPress.SetFlag(True)
            ElseIf nr = 80 Then

                AutoPlay = Not AutoPlay
                HandleKeyPress.SetFlag(True)
                dostuff()
            End If
        Catch

        End Try

    End Function

    ''' <summary>
    ''' Runs on each timer tick. It first reaps a finished or stopped AI thread. It then looks for
    ''' the next awake regime and, when a human is watching and that regime is AI-controlled with no
    ''' AI running, ends the turn. Otherwise it advances autoplay or refreshes the slider at fixed
    ''' intervals.
    ''' </summary>
    Overrides Function handleTimer() As WindowReturnClass
        handleTimer = New WindowReturnClass

        If Not IsNothing(game.AIThread) Then

            ' A thread in the Stopped state, or one whose AIRunning flag has been cleared, is
            ' marked not running and joined, so later ticks see the flags as false.
            If game.AIThread.ThreadState = System.Threading.ThreadState.Stopped Then

                game.AIThreadRunning = False
                game.AIRunning = False
                game.AIThread.Abort()
                game.AIThread.Join()

            End If
            If game.AIRunning = False And game.AIThreadRunning = True Then
                game.AIThreadRunning = False
                game.AIThread.Abort()
                game.AIThread.Join()
            End If
        End If
        Dim cont As Integer = 1
        Dim tempy1 As Integer
        Dim xx As Integer
        xx = game.Data.Turn
        Dim newaiplay As Boolean
        newaiplay = False
        ' Walks forward from the current turn to the first regime that is not asleep, wrapping
        ' past RegimeCounter to 0. tempy1 counts the wraps and ends the search after the second,
        ' so when every regime sleeps, newaiplay stays False. Example: with 3 regimes and turn 2,
        ' the search checks 0, then 1.
        Do While cont = 1
            xx = xx + 1
            If xx > game.Data.RegimeCounter Then
                xx = 0
                tempy1 = tempy1 + 1
            End If
            If tempy1 > 1 Then cont = 0
            If game.Data.RegimeObj(xx).Sleep = False Then
                newaiplay = game.Data.RegimeObj(xx).AI
                cont = 0
            End If
        Loop
        game.EditObj.LastHistoryStep = -1
        ' When the next awake regime is AI-controlled and no AI is running, the current step is
        ' saved in LastHistoryStep for the constructor to resume from, and the AI is closed before
        ' the command is returned.
        If HumanPlayer > -1 And newaiplay = True And game.AIRunning = False And game.AIThreadRunning = False Then
            game.EditObj.AIMoving = False
            game.EditObj.LastHistoryStep = Curstep
            If game.Data.UseAI = 0 Then game.AIObj.CloseAI()
            If game.Data.UseAI = 1 Then game.NewAIObj.CloseAI()
            handleTimer.SetFlag(True)
            handleTimer.AddCommand(3, 4)

            Exit Function
        End If

        If AutoPlay Then
            Dim newtime As Date
            newtime = Now
            Dim mydiff As TimeSpan
            mydiff = newtime.Subtract(showtime)
            ' In VB, And binds tighter than Or, so the test reads (elapsed > 0.1 s and no battle
            ' shown) or elapsed > 2 s. TimeSpan ticks are 100 ns each. Plain steps therefore
            ' advance every 0.1 s, and a battle stays on screen for 2 s.
            If mydiff.Ticks > 1000000 And game.EditObj.HisLossCounter = -1 Or mydiff.Ticks > 20000000 Then
                If HumanPlayer > -1 Then EndStep = game.HandyFunctionsObj.GetRegimeHistoryTotSteps(HumanPlayer)

                showtime = Now
                ' A step is taken while steps remain, when EndStep is -1, or once the AI has
                ' finished and the replay has caught up. In that last case Curstep moves past
                ' EndStep, which leads to the turn-ending branch below. While the AI runs the
                ' newest step is left alone: the AI thread may still be recording it, and Forward
                ' would skip the records added to it afterwards.
                If Curstep < EndStep - 1 Or (Curstep < EndStep And game.AIRunning = False And game.AIThreadRunning = False) Or EndStep = -1 Or (game.EditObj.AIMoving = True And game.AIRunning = False And game.AIThreadRunning = False And Curstep >= EndStep) Then


                    ' TempCoordList is cleared before each step, so only the hexes of the newest
                    ' step are collected.
                    game.EditObj.TempCoordList = New CoordList
                    Forward(1)



                    Curstep = Curstep + 1
                    StartStep = 1
                    ' Without a human watching, autoplay stops by itself at the last step.
                    If Curstep = EndStep And HumanPlayer = -1 Then AutoPlay = False
                    If HumanPlayer > -1 Then
                        If Curstep >= EndStep Or EndStep = -1 Then


                            ' With a human watching, the turn ends only after the replay has
                            ' caught up and no AI is running.
                            If (game.AIRunning = False And game.AIThreadRunning = False) Then
                                game.EditObj.AIMoving = False
                                If game.Data.UseAI = 0 Then game.AIObj.CloseAI()
                                If game.Data.UseAI = 1 Then game.NewAIObj.CloseAI()
                                handleTimer.SetFlag(True)
                                handleTimer.AddCommand(3, 4)

                                Exit Function
                            End If
                        End If
                    End If

                    handleTimer.AddCommand(4, 12)
                    handleTimer.SetFlag(True)

                    Me.dostuff()

                ElseIf game.AIRunning = True Then
                    handleTimer.SetFlag(True)

                    Me.dostuff()

                End If

            ElseIf mydiff.Ticks > 2500000 And game.AIRunning = True Then
                handleTimer.SetFlag(True)


                dostuff()


            End If

        Else
            Dim newtime As Date
            newtime = Now
            Dim mydiff As TimeSpan
            mydiff = newtime.Subtract(showtime)
            ' With autoplay off, every 0.25 s while the AI runs, EndStep is refreshed and the
            ' slider is rebuilt so its range grows.
            If mydiff.Ticks > 2500000 And game.AIRunning = True Then

                EndStep = game.HandyFunctionsObj.GetRegimeHistoryTotSteps(HumanPlayer)
                handleTimer.SetFlag(True)

                showtime = Now
                dostuffonlyslider()
            ElseIf mydiff.Ticks > 10000000 And game.AIRunning = False And Me.ExitId = 0 Then
                handleTimer.SetFlag(True)

                showtime = Now
                dostuffonlyslider()
            End If


        End If

    End Function


    ''' <summary>
    ''' Hit-tests the click against each subpart rectangle (strict inequalities, so edges do not
    ''' count) and handles only the first subpart that contains the point, then returns. If nothing
    ''' is hit, or there are no subparts, the flag is False.
    ''' </summary>
    Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i As Integer
        HandleMouseClick = New WindowReturnClass
        If SubPartCounter = -1 Then
            HandleMouseClick.SetFlag(False)
            Exit Function
        End If

        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < (SubPartX(i) + SubPartW(i)) Then
                If y > SubPartY(i) And y < (SubPartY(i) + SubPartH(i)) Then


                    Select Case SubPartID(i)


                        Case Me.mapid
                            ' The value returned by the list click is used as the map index. A
                            ' negative value means no row was chosen, and nothing changes.
                            Dim xx1 As Integer = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                            If xx1 > -1 Then
                                detailnr = xx1
                                ' Switching maps resets the scroll corner, the selection and the
                                ' highlighted hexes, and rebuilds the minimap for the new map.
                                game.EditObj.MapSelected = xx1
                                game.CornerX = 0
                                game.CornerY = 0
                                game.SelectX = 0
                                game.SelectY = 0
                                game.EditObj.UnitSelected = -1
                                game.EditObj.TempCoordList = New CoordList
                                game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 200, 150, , , True)

                                HandleMouseClick.AddCommand(4, 12)
                                dostuff()
                                HandleMouseClick.SetFlag(True)
                            End If
                        Case Me.SkipId
                            ' From the start, one step is taken first so that lastregime holds the
                            ' regime of a real record before the comparison.
                            If Curstep = 0 And Curstep < EndStep Then
                                Forward(1)
                                Curstep = Curstep + 1
                            End If
                            If lastregime > -1 Then
                                Dim lastregime2 As Integer = lastregime
                                Dim xyzz As Integer = 1
                                Dim xyz3 As Integer
                                ' Steps forward one at a time until the regime of the applied
                                ' record differs from the one seen at the start, then names the
                                ' new regime in a message box. If the end comes first, the loop
                                ' stops without a message. Example: records from regimes 1, 1, 2
                                ' stop after the third step.
                                Do While xyzz = 1
                                    xyzz = 0
                                    If Curstep < EndStep Then
                                        Forward(1)
                                        Curstep = Curstep + 1
                                        xyzz = 1
                                        xyz3 = lastregime
                                        If xyz3 <> lastregime2 And xyz3 <> -1 Then
                                            MsgBox("History from " & Me.game.Data.RegimeObj(xyz3).Name, , "Decisive Campaigns: The Blitzkrieg From Warsaw To Paris")

                                            xyzz = 0
                                        End If
                                    End If


                                Loop

                                HandleMouseClick.AddCommand(4, 12)
                                dostuff()
                                SubPartFlag(i) = True
                                HandleMouseClick.SetFlag(True)

                            End If
                        Case Me.Slider1Id


                            Dim newstep As Integer
                            newstep = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)

                            ' Moving forward applies only the difference, newstep - Curstep.
                            ' Moving back can't undo steps, so it resets with StartSit and replays
                            ' newstep steps from the beginning.
                            If newstep > Curstep Then
                                game.EditObj.TempCoordList = New CoordList
                                Forward(newstep - Curstep)


                                HandleMouseClick.AddCommand(4, 12)
                                Curstep = newstep
                                dostuff()
                            ElseIf newstep < Curstep Then
                                Me.StartSit()
                                Forward(newstep)
                                ' On the backward path TempCoordList is cleared after the replay,
                                ' so the hexes touched while catching up are not highlighted.
                                game.EditObj.TempCoordList = New CoordList

                                HandleMouseClick.AddCommand(4, 12)

                                Curstep = newstep
                                dostuff()

                            End If
                            HandleMouseClick.SetFlag(True)

                        Case Me.SpecialId
                            ' At the end, Back rewinds to the starting snapshot with Curstep = 0.
                            If Curstep >= EndStep Then

                                Me.StartSit()
                                game.EditObj.TempCoordList = New CoordList


                                Curstep = 0
                            Else

                                ' Next Battle takes single steps until Forward leaves an attack
                                ' type set or the end is reached. TempCoordList is cleared on
                                ' every pass, so only the hexes of the final step stay
                                ' highlighted.
                                Do
                                    Me.Forward(1)
                                    game.EditObj.TempCoordList = New CoordList


                                    Curstep = Curstep + 1
                                Loop Until game.EditObj.HisAttackType > -1 Or Curstep >= EndStep



                            End If


                            HandleMouseClick.AddCommand(4, 12)
                            dostuff()
                            HandleMouseClick.SetFlag(True)

                        Case Me.ExitId
                            ' While a human is watching, the exit button ends the turn the same
                            ' way the timer does: it closes the AI, clears AIMoving and sends the
                            ' same command.
                            If HumanPlayer > -1 Then
                                If game.Data.UseAI = 0 Then game.AIObj.CloseAI()
                                If game.Data.UseAI = 1 Then game.NewAIObj.CloseAI()
                                HandleMouseClick.SetFlag(True)

                                game.EditObj.AIMoving = False

                                HandleMouseClick.AddCommand(3, 4)

                                game.EditObj.OrderType = 0
                                game.EditObj.TempCoordList = New CoordList

                                Exit Function
                            End If
                            game.EditObj.TempCoordList = New CoordList
                            If game.Data.RuleVar(839) = 0 Then
                                HandleMouseClick.AddCommand(3, 3)
                            Else
                                HandleMouseClick.AddCommand(3, 11)

                            End If
                            game.EditObj.OrderType = 0
                            HandleMouseClick.SetFlag(True)
                        Case Me.ViewAntiCapId
                            game.EditObj.OrderType = 27
                            HandleMouseClick.AddCommand(4, 12)
                            dostuff()
                            HandleMouseClick.SetFlag(True)
                        Case Me.ViewAntiCap2Id
                            game.EditObj.OrderType = 28
                            HandleMouseClick.AddCommand(4, 12)
                            dostuff()
                            HandleMouseClick.SetFlag(True)
                        Case Me.ViewAntiCap3Id
                            game.EditObj.OrderType = 29
                            HandleMouseClick.AddCommand(4, 12)
                            dostuff()
                            HandleMouseClick.SetFlag(True)
                        Case Me.ViewSupplyId
                            game.EditObj.OrderType = 38
                            StartSit()
                            HandleMouseClick.AddCommand(4, 12)
                            dostuff()
                            HandleMouseClick.SetFlag(True)
                        Case Me.ViewHistoryId
                            game.EditObj.OrderType = 26
                            HandleMouseClick.AddCommand(4, 12)
                            dostuff()
                            HandleMouseClick.SetFlag(True)
                        Case Me.OptionsListId
                            ' A click in a loss list only marks that list for redraw; the selected
                            ' row is not used.
                            Dim menuselect As Integer = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                            SubPartFlag(i) = True
                            HandleMouseClick.SetFlag(True)
                        Case Me.OptionsList2Id
                            Dim menuselect As Integer = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                            SubPartFlag(i) = True
                            HandleMouseClick.SetFlag(True)
                        Case Me.AutoPlayID
                            ' Turning autoplay on at the end of the history first rewinds to the
                            ' start, so playback begins from step 0.
                            AutoPlay = Not AutoPlay
                            If AutoPlay And Curstep >= EndStep Then
                                StartSit()
                                Curstep = 0
                            End If
                            dostuff()
                            HandleMouseClick.SetFlag(True)

                        ' The click position is passed to the minimap subpart, and then the panel
                        ' and map are redrawn.
                        Case Me.MiniMapId

                            SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                            dostuff()

                            HandleMouseClick.AddCommand(4, 12)
                            HandleMouseClick.SetFlag(True)

                    End Select

                    Exit Function
                End If
            End If
        Next i

        HandleMouseClick.SetFlag(False)

        Exit Function
    End Function

End Class
