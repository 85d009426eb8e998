''' <summary>
''' Debug window for one AI regime. Initialize must run before any button, because it sets Game and,
''' once per session, builds the AI; the buttons then read and change Game.NewAIObj in place. Every
''' AI call is wrapped in the same pattern: save Game.Data.Turn, set it to EditObj.TempAIRegime,
''' call the AI, then restore Turn so the main game's current side is left as it was.
''' </summary>
Public Class Form5
    ''' <summary>
    ''' Main window. The constructor disables it and Button1 enables it again, so it cannot be used
    ''' while this form is open.
    ''' </summary>
    Private formref As Form1

    Public type As Integer
    Public nr, nr2 As Integer

    ''' <summary>
    ''' Set by Initialize; the event handlers assume it is already assigned.
    ''' </summary>
    Public Game As GameClass

    Private Sub Form5_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Builds the AI the first time it is called, then fills the group list, the unit list of the
    ''' selected group and the strategy list. regnr is stored only on that first call; later calls
    ''' keep the regime and AI state from the first call and only redraw the lists.
    ''' </summary>
    Public Sub Initialize(ByVal tGame As GameClass, ByVal regnr As Integer)
        Game = tGame
        Me.BringToFront()
        Me.Show()
        Me.Focus()

        Dim i As Integer
        Dim hqnr As Integer
        Dim EnemySignt As Integer
        Dim txt As String
        Dim oldturn As Integer
        ' EditObj.TempAIInitialized is what stops a second NewAIClass from being built when the
        ' form is opened again, so the AI state survives between openings.
        If Game.EditObj.TempAIInitialized = False Then
            formref.Cursor = Cursors.WaitCursor
            Game.NewAIObj = New NewAIClass(Game)
            ' ReDim with upper bound UnitCounter gives each array UnitCounter + 1 slots, one per
            ' unit index 0..UnitCounter, matching the copy loop below.
            ReDim Game.EditObj.tempgroup(Game.Data.UnitCounter)
            ReDim Game.EditObj.tempfall(Game.Data.UnitCounter)
            ReDim Game.EditObj.tempdef(Game.Data.UnitCounter)
            ReDim Game.EditObj.tempatt(Game.Data.UnitCounter)
            ReDim Game.EditObj.tempfollow(Game.Data.UnitCounter)
            ReDim Game.EditObj.tempstyle(Game.Data.UnitCounter)
            ReDim Game.EditObj.templeft(Game.Data.UnitCounter)
            ReDim Game.EditObj.tempright(Game.Data.UnitCounter)

            ' Copies every unit's current AI group, area assignments and attack style into the
            ' EditObj temp arrays before InitAI runs.
            For i = 0 To Game.Data.UnitCounter
                Game.EditObj.tempgroup(i) = Game.Data.UnitObj(i).AIGroup
                Game.EditObj.tempfall(i) = Game.Data.UnitObj(i).AIFallback
                Game.EditObj.tempdef(i) = Game.Data.UnitObj(i).AIDefend
                Game.EditObj.tempatt(i) = Game.Data.UnitObj(i).AIAttack
                Game.EditObj.tempfollow(i) = Game.Data.UnitObj(i).AIFollowup
                Game.EditObj.tempstyle(i) = Game.Data.UnitObj(i).AIAttackStyle
                Game.EditObj.templeft(i) = Game.Data.UnitObj(i).AILeftFlank
                Game.EditObj.tempright(i) = Game.Data.UnitObj(i).AIRightFlank
            Next
            ' Setting both log counters to -1 empties the AI log, so later output covers only
            ' calls made from this window.
            Game.NewAIObj.LogCounter = -1
            Game.NewAIObj.LogCounter2 = -1

            Game.EditObj.TempAIRegime = regnr
            oldturn = Game.Data.Turn
            ' Turn is switched before the AP loop and InitAI, and restored after InitAI.
            Game.Data.Turn = Game.EditObj.TempAIRegime
            For i = 0 To Game.Data.UnitCounter
                ' Only units of the analysed regime with PreDef = -1 are changed. Each of their SF
                ' entries gets Ap equal to Rdn, plus a bonus of 25 capped at 100 when
                ' SupplyConsume is above 80. For example, Rdn 60 gives Ap 85 and Rdn 90 gives
                ' min(100, 115) = 100; without enough supply, Rdn 60 gives Ap 60.
                If Game.Data.UnitObj(i).PreDef = -1 And Game.Data.UnitObj(i).Regime = Game.EditObj.TempAIRegime Then
                    For hqnr = 0 To Game.Data.UnitObj(i).SFCount
                        If Game.Data.UnitObj(i).SupplyConsume > 80 Then
                            Game.Data.SFObj(Game.Data.UnitObj(i).SFList(hqnr)).Ap = Math.Min(100, Game.Data.SFObj(Game.Data.UnitObj(i).SFList(hqnr)).Rdn + 25)
                        Else
                            Game.Data.SFObj(Game.Data.UnitObj(i).SFList(hqnr)).Ap = Game.Data.SFObj(Game.Data.UnitObj(i).SFList(hqnr)).Rdn
                        End If
                    Next
                End If
            Next
            Game.EditObj.TempAIInitialized = True
            Game.NewAIObj.InitAI()
            Game.Data.Turn = oldturn
            ' No group is selected after the first build, so the unit list stays empty until
            ' Button2 picks a group.
            Game.EditObj.TempAIGroup = -1
            Game.EditObj.TempAIInitialized = True
            formref.Cursor = Cursors.Default
        End If

        ListBox1.Items.Clear()
        ' One entry per AI group, 0..GroupCounter. The ListItem ID is the group index, which
        ' Button2 reads back. GetGroupHQ is called with Turn swapped; a result of -1 means the
        ' group has no units, and otherwise the HQ unit's areas and stance are shown.
        For i = 0 To Game.NewAIObj.GroupCounter
            oldturn = Game.Data.Turn
            Game.Data.Turn = Game.EditObj.TempAIRegime
            hqnr = Game.NewAIObj.GetGroupHQ(i)
            Game.Data.Turn = oldturn
            If hqnr > -1 Then
                txt = " Fallback = " & Game.NewAIObj.GetAreaName(Game.Data.UnitObj(hqnr).AIFallback, True) & ", Defend = " & Game.NewAIObj.GetAreaName(Game.Data.UnitObj(hqnr).AIDefend, True) & ", Attack= " & Game.NewAIObj.GetAreaName(Game.Data.UnitObj(hqnr).AIAttack, True) & ", Followup = " & Game.NewAIObj.GetAreaName(Game.Data.UnitObj(hqnr).AIFollowup, True) & ", Stance = " & Str(Game.Data.UnitObj(hqnr).AIAttackStyle)
            Else
                txt = "No Units in Group"
            End If
            ListBox1.Items.Add(New ListItem(i, Game.NewAIObj.GroupName(i) & "...." & txt, ""))
        Next i

        ' Rebuilds the unit list for the stored group. This is the same logic as Button2, so a
        ' change to the marker text must be made in both places.
        If Game.EditObj.TempAIGroup > -1 Then
            ListBox1.SelectedIndex = Game.EditObj.TempAIGroup
            Dim movenr As Integer

            ListBox2.Items.Clear()
            For i = 0 To Game.Data.UnitCounter
                ' Lists only units of the analysed regime with PreDef = -1 that belong to the
                ' selected group.
                If Game.Data.UnitObj(i).PreDef = -1 And Game.Data.UnitObj(i).Regime = Game.EditObj.TempAIRegime Then
                    If Game.Data.UnitObj(i).AIGroup = Game.EditObj.TempAIGroup Then
                        movenr = -1


                        ' Linear search for the unit's entry in the move matrix. The first match
                        ' wins, and movenr stays -1 if the unit has no entry.
                        For EnemySignt = 0 To Game.NewAIObj.MoveMatrixCounter
                            If Game.NewAIObj.MoveMatrixUnit(EnemySignt) = i Then
                                movenr = EnemySignt
                                Exit For
                            End If
                        Next

                        ' The matrix entry is replaced by its marker number. Units without a
                        ' matrix entry are not listed at all, while entries with marker 0 or less
                        ' are listed as "No Marker".
                        If movenr > -1 Then
                            movenr = Game.NewAIObj.MoveMatrixUnitMarker(movenr)
                            If movenr > 0 Then
                                ' TempCategory chooses the marker list: 1 normal, 2 artillery, 3
                                ' air, 4 engineer. Engineers fall back to the normal MarkerList
                                ' when EngineerMarkerList has no entries (Counter = -1).
                                If Game.Data.UnitObj(i).TempCategory = 1 Then
                                    txt = ", Marker [[" & Str(movenr) & ") Type=" & Str(Game.NewAIObj.MarkerList.Weight(movenr)) & "," & Str(Game.NewAIObj.MarkerList.Data1(movenr)) & "," & Str(Game.NewAIObj.MarkerList.Data2(movenr)) & "," & Str(Game.NewAIObj.MarkerList.Data3(movenr)) & "," & Str(Game.NewAIObj.MarkerList.Data4(movenr)) & " ]] "
                                ElseIf Game.Data.UnitObj(i).TempCategory = 2 Then
                                    txt = ", Marker [[ART" & Str(movenr) & ") Type=" & Str(Game.NewAIObj.ArtMarkerList.Weight(movenr)) & "," & Str(Game.NewAIObj.ArtMarkerList.Data1(movenr)) & "," & Str(Game.NewAIObj.ArtMarkerList.Data2(movenr)) & "," & Str(Game.NewAIObj.ArtMarkerList.Data3(movenr)) & "," & Str(Game.NewAIObj.ArtMarkerList.Data4(movenr)) & " ]] "
                                ElseIf Game.Data.UnitObj(i).TempCategory = 3 Then
                                    txt = ", Marker [[AIR" & Str(movenr) & ") Type=" & Str(Game.NewAIObj.AirMarkerList.Weight(movenr)) & "," & Str(Game.NewAIObj.AirMarkerList.Data1(movenr)) & "," & Str(Game.NewAIObj.AirMarkerList.Data2(movenr)) & "," & Str(Game.NewAIObj.AirMarkerList.Data3(movenr)) & "," & Str(Game.NewAIObj.AirMarkerList.Data4(movenr)) & " ]] "
                                ElseIf Game.Data.UnitObj(i).TempCategory = 4 Then
                                    If Game.NewAIObj.EngineerMarkerList.Counter > -1 Then
                                        txt = ", Marker [[ENG" & Str(movenr) & ") Type=" & Str(Game.NewAIObj.EngineerMarkerList.Weight(movenr)) & "," & Str(Game.NewAIObj.EngineerMarkerList.Data1(movenr)) & "," & Str(Game.NewAIObj.EngineerMarkerList.Data2(movenr)) & "," & Str(Game.NewAIObj.EngineerMarkerList.Data3(movenr)) & "," & Str(Game.NewAIObj.EngineerMarkerList.Data4(movenr)) & " ]] "
                                    Else
                                        txt = ", Marker [[" & Str(movenr) & ") Type=" & Str(Game.NewAIObj.MarkerList.Weight(movenr)) & "," & Str(Game.NewAIObj.MarkerList.Data1(movenr)) & "," & Str(Game.NewAIObj.MarkerList.Data2(movenr)) & "," & Str(Game.NewAIObj.MarkerList.Data3(movenr)) & "," & Str(Game.NewAIObj.MarkerList.Data4(movenr)) & " ]] "
                                    End If
                                End If
                            Else
                                txt = "No Marker"
                            End If

                            ' The number in parentheses is the unit's TempSlot. The ListItem ID is
                            ' the unit index.
                            ListBox2.Items.Add(New ListItem(i, Game.Data.UnitObj(i).Name & "(" & Str(Game.Data.UnitObj(i).TempSlot) & ")....." & txt, ""))
                        End If
                    End If
                End If
            Next i
        End If

        ListBox3.Items.Clear()
        ' One line per group that has a strategy, labelled with the group name for index i. The
        ' record found by FindNr with i as its first key holds the five area steps in Data1..Data5,
        ' shown by area name.
        For i = 0 To Game.NewAIObj.GroupCounter
            oldturn = Game.Data.Turn
            Game.Data.Turn = Game.EditObj.TempAIRegime
            EnemySignt = Game.NewAIObj.BestStrategy.FindNr(i, -1, -1, -1, -1, -1)
            If EnemySignt > -1 Then
                txt = Game.NewAIObj.GroupName(i) & ") STEP1 = " & Game.NewAIObj.GetAreaName(Game.NewAIObj.BestStrategy.Data1(EnemySignt), True)
                txt = txt & ", STEP2 = " & Game.NewAIObj.GetAreaName(Game.NewAIObj.BestStrategy.Data2(EnemySignt), True)
                txt = txt & ", STEP3 = " & Game.NewAIObj.GetAreaName(Game.NewAIObj.BestStrategy.Data3(EnemySignt), True)
                txt = txt & ", STEP4 = " & Game.NewAIObj.GetAreaName(Game.NewAIObj.BestStrategy.Data4(EnemySignt), True)
                txt = txt & ", STEP5 = " & Game.NewAIObj.GetAreaName(Game.NewAIObj.BestStrategy.Data5(EnemySignt), True)


                ' A second record, keyed by group index + 99000, holds the group's stance in Data1.
                EnemySignt = Game.NewAIObj.BestStrategy.FindNr(i + 99000, -1, -1, -1, -1, -1)
                txt = txt & ", STANCE = " & Str(Game.NewAIObj.BestStrategy.Data1(EnemySignt))
                ListBox3.Items.Add(New ListItem(i, Game.NewAIObj.GroupName(i) & "...." & txt, ""))
            End If
            Game.Data.Turn = oldturn
        Next i


    End Sub

    ''' <summary>
    ''' Re-enables and refreshes the main window before closing, because the constructor disabled
    ''' it.
    ''' </summary>
    Private Sub Button1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        formref.Enabled = True
        formref.DoRefresh()
        formref.Show()
        formref.Focus()

        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs the tactical AI with the selected group stored as EditObj.TempAIGroup, writes the log
    ''' of that run only, and then rebuilds the unit list so the new markers are visible. With no
    ''' selection the AI is not run, and the list is rebuilt for the previously stored group.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        formref.Cursor = Cursors.WaitCursor
        Dim i, EnemySignt As Integer

        Dim txt As String
        If ListBox1.SelectedIndex >= 0 Then
            Dim oldturn As Integer
            Dim tListItem As ListItem = ListBox1.SelectedItem
            Game.EditObj.TempAIGroup = tListItem.ID
            Game.NewAIObj.LogCounter = -1
            Game.NewAIObj.LogCounter2 = -1
            oldturn = Game.Data.Turn
            Game.Data.Turn = Game.EditObj.TempAIRegime
            ' ExecuteAI runs with Turn set to the analysed regime. Turn is restored before
            ' WriteLog.
            Game.NewAIObj.ExecuteAI()
            Game.Data.Turn = oldturn
            Game.NewAIObj.WriteLog()

        End If

        Dim movenr As Integer

        ' Same unit and marker listing as in Initialize.
        ListBox2.Items.Clear()
        For i = 0 To Game.Data.UnitCounter
            If Game.Data.UnitObj(i).PreDef = -1 And Game.Data.UnitObj(i).Regime = Game.EditObj.TempAIRegime Then
                If Game.Data.UnitObj(i).AIGroup = Game.EditObj.TempAIGroup Then
                    movenr = -1
                    For EnemySignt = 0 To Game.NewAIObj.MoveMatrixCounter
                        If Game.NewAIObj.MoveMatrixUnit(EnemySignt) = i Then
                            movenr = EnemySignt
                            Exit For
                        End If
                    Next

                    If movenr > -1 Then
                        movenr = Game.NewAIObj.MoveMatrixUnitMarker(movenr)
                        If movenr > 0 Then
                            If Game.Data.UnitObj(i).TempCategory = 1 Then
                                txt = ", Marker [[" & Str(movenr) & ") Type=" & Str(Game.NewAIObj.MarkerList.Weight(movenr)) & "," & Str(Game.NewAIObj.MarkerList.Data1(movenr)) & "," & Str(Game.NewAIObj.MarkerList.Data2(movenr)) & "," & Str(Game.NewAIObj.MarkerList.Data3(movenr)) & "," & Str(Game.NewAIObj.MarkerList.Data4(movenr)) & " ]] "
                            ElseIf Game.Data.UnitObj(i).TempCategory = 2 Then
                                txt = ", Marker [[ART" & Str(movenr) & ") Type=" & Str(Game.NewAIObj.ArtMarkerList.Weight(movenr)) & "," & Str(Game.NewAIObj.ArtMarkerList.Data1(movenr)) & "," & Str(Game.NewAIObj.ArtMarkerList.Data2(movenr)) & "," & Str(Game.NewAIObj.ArtMarkerList.Data3(movenr)) & "," & Str(Game.NewAIObj.ArtMarkerList.Data4(movenr)) & " ]] "
                            ElseIf Game.Data.UnitObj(i).TempCategory = 3 Then
                                txt = ", Marker [[AIR" & Str(movenr) & ") Type=" & Str(Game.NewAIObj.AirMarkerList.Weight(movenr)) & "," & Str(Game.NewAIObj.AirMarkerList.Data1(movenr)) & "," & Str(Game.NewAIObj.AirMarkerList.Data2(movenr)) & "," & Str(Game.NewAIObj.AirMarkerList.Data3(movenr)) & "," & Str(Game.NewAIObj.AirMarkerList.Data4(movenr)) & " ]] "
                            ElseIf Game.Data.UnitObj(i).TempCategory = 4 Then
                                If Game.NewAIObj.EngineerMarkerList.Counter > -1 Then
                                    txt = ", Marker [[ENG" & Str(movenr) & ") Type=" & Str(Game.NewAIObj.EngineerMarkerList.Weight(movenr)) & "," & Str(Game.NewAIObj.EngineerMarkerList.Data1(movenr)) & "," & Str(Game.NewAIObj.EngineerMarkerList.Data2(movenr)) & "," & Str(Game.NewAIObj.EngineerMarkerList.Data3(movenr)) & "," & Str(Game.NewAIObj.EngineerMarkerList.Data4(movenr)) & " ]] "
                                Else
                                    txt = ", Marker [[" & Str(movenr) & ") Type=" & Str(Game.NewAIObj.MarkerList.Weight(movenr)) & "," & Str(Game.NewAIObj.MarkerList.Data1(movenr)) & "," & Str(Game.NewAIObj.MarkerList.Data2(movenr)) & "," & Str(Game.NewAIObj.MarkerList.Data3(movenr)) & "," & Str(Game.NewAIObj.MarkerList.Data4(movenr)) & " ]] "
                                End If
                            End If
                        Else
                            txt = "No Marker"
                        End If

                        ListBox2.Items.Add(New ListItem(i, Game.Data.UnitObj(i).Name & "(" & Str(Game.Data.UnitObj(i).TempSlot) & ")....." & txt, ""))
                    End If
                End If
            End If
        Next i

        formref.Cursor = Cursors.Default
    End Sub

    Private Sub Form5_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseClick

    End Sub

    Private Sub Form5_PaddingChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PaddingChanged

    End Sub

    ''' <summary>
    ''' Disables the main window before the controls are built. Initialize must still be called
    ''' afterwards to attach the game.
    ''' </summary>
    Public Sub New(ByVal tformref As Form1)

        formref = tformref
        formref.Enabled = False
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Scores the selected group's current markers as one set of moves and prints the score
    ''' followed by the AI log. It needs a group chosen through Button2, because TempAIGroup is -1
    ''' until then.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim i, EnemySignt, Score As Integer
        Dim SList As New SimpleList
        If Game.EditObj.TempAIGroup = -1 Then
            MsgBox("no group selected")
            Exit Sub
        End If
        Dim cc As Integer
        Dim eearea1, eearea2 As Integer
        Dim movenr As Integer


        ' cc numbers the candidate moves and becomes each entry's key in SList.
        cc = 0
        For i = 0 To Game.Data.UnitCounter
            If Game.Data.UnitObj(i).PreDef = -1 And Game.Data.UnitObj(i).Regime = Game.EditObj.TempAIRegime Then
                If Game.Data.UnitObj(i).AIGroup = Game.EditObj.TempAIGroup Then
                    movenr = -1
                    For EnemySignt = 0 To Game.NewAIObj.MoveMatrixCounter
                        If Game.NewAIObj.MoveMatrixUnit(EnemySignt) = i Then
                            movenr = EnemySignt
                            Exit For
                        End If
                    Next

                    If movenr > -1 Then
                        ' Each added entry carries weight 1, the move-matrix index, the marker
                        ' number and the marker's two area values (Data1 and Data2) from the list
                        ' that matches the unit's TempCategory.
                        If Game.NewAIObj.MoveMatrixUnitMarker(movenr) > -1 Then
                            If Game.Data.UnitObj(i).TempCategory = 1 Then
                                eearea1 = Game.NewAIObj.MarkerList.Data1(Game.NewAIObj.MoveMatrixUnitMarker(movenr))
                                eearea2 = Game.NewAIObj.MarkerList.Data2(Game.NewAIObj.MoveMatrixUnitMarker(movenr))
                            ElseIf Game.Data.UnitObj(i).TempCategory = 2 Then
                                eearea1 = Game.NewAIObj.ArtMarkerList.Data1(Game.NewAIObj.MoveMatrixUnitMarker(movenr))
                                eearea2 = Game.NewAIObj.ArtMarkerList.Data2(Game.NewAIObj.MoveMatrixUnitMarker(movenr))
                            ElseIf Game.Data.UnitObj(i).TempCategory = 3 Then
                                eearea1 = Game.NewAIObj.AirMarkerList.Data1(Game.NewAIObj.MoveMatrixUnitMarker(movenr))
                                eearea2 = Game.NewAIObj.AirMarkerList.Data2(Game.NewAIObj.MoveMatrixUnitMarker(movenr))
                            ElseIf Game.Data.UnitObj(i).TempCategory = 4 Then
                                If Game.NewAIObj.EngineerMarkerList.Counter > -1 Then
                                    eearea1 = Game.NewAIObj.EngineerMarkerList.Data1(Game.NewAIObj.MoveMatrixUnitMarker(movenr))
                                    eearea2 = Game.NewAIObj.EngineerMarkerList.Data2(Game.NewAIObj.MoveMatrixUnitMarker(movenr))
                                Else
                                    eearea1 = Game.NewAIObj.MarkerList.Data1(Game.NewAIObj.MoveMatrixUnitMarker(movenr))
                                    eearea2 = Game.NewAIObj.MarkerList.Data2(Game.NewAIObj.MoveMatrixUnitMarker(movenr))
                                End If

                            End If
                            ' cc is counted before the area test, so skipped units leave gaps in
                            ' the keys. For example, with three units where the second has an area
                            ' of -1, the keys are 1 and 3.
                            cc = cc + 1
                            If eearea1 > -1 And eearea2 > -1 Then
                                SList.Add(cc, 1, movenr, Game.NewAIObj.MoveMatrixUnitMarker(movenr), eearea1, eearea2, 0, False)
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Game.NewAIObj.LogCounter = -1
        Game.NewAIObj.LogCounter2 = -1
        Dim oldturn As Integer
        oldturn = Game.Data.Turn
        Game.Data.Turn = Game.EditObj.TempAIRegime
        ' GetMoveScore runs with Turn swapped and True as the second argument. Its log lines
        ' (LogTxt 0..LogCounter) are printed after the score, and the log was emptied just before
        ' the call.
        Score = Game.NewAIObj.GetMoveScore(SList, True)
        Game.Data.Turn = oldturn
        TextBox1.Text = "SCORE = " & Str(Score) & vbNewLine & vbNewLine
        For i = 0 To Game.NewAIObj.LogCounter
            TextBox1.Text = TextBox1.Text & Game.NewAIObj.LogTxt(i) & vbNewLine
        Next
    End Sub


    ''' <summary>
    ''' Lets the user overwrite the strategy of the group selected in ListBox3 by typing area
    ''' numbers, then a stance, and finally redraws the strategy list.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click

        Dim EnemySignt As Integer
        Dim i As Integer
        Dim txt As String
        Dim oldturn As Integer
        If ListBox3.SelectedIndex >= 0 Then
            Dim tListItem As ListItem

            Dim ss As Integer
            ' Numbers every area 0..AreaCount in TextBox1 so the user can see which number to type
            ' at each prompt. The form is sent back while the prompts are open and brought forward
            ' again by Show and Focus.
            Me.SendToBack()
            TextBox1.Text = "AREAS" & vbNewLine & vbNewLine
            For ss = 0 To Game.NewAIObj.AreaCount
                TextBox1.Text = TextBox1.Text & Str(ss) & ") " & Game.NewAIObj.GetAreaName(ss, True) & vbNewLine
            Next

            tListItem = ListBox3.SelectedItem
            ' Record that holds the selected group's five steps; the ListItem ID is the group
            ' index.
            EnemySignt = Game.NewAIObj.BestStrategy.FindNr(tListItem.ID, -1, -1, -1, -1, -1)
            ' Val turns text that is not a number into 0, which counts as an invalid step.
            Game.NewAIObj.BestStrategy.Data1(EnemySignt) = Val(InputBox("STEP 1"))
            If Game.NewAIObj.BestStrategy.Data1(EnemySignt) < 1 Or Game.NewAIObj.BestStrategy.Data1(EnemySignt) > Game.NewAIObj.AreaCount Then
                Game.NewAIObj.BestStrategy.Data1(EnemySignt) = Game.NewAIObj.CorpsLoc(tListItem.ID)
                Game.NewAIObj.BestStrategy.Data2(EnemySignt) = Game.NewAIObj.CorpsLoc(tListItem.ID)
                Game.NewAIObj.BestStrategy.Data3(EnemySignt) = Game.NewAIObj.CorpsLoc(tListItem.ID)
                Game.NewAIObj.BestStrategy.Data4(EnemySignt) = Game.NewAIObj.CorpsLoc(tListItem.ID)
                Game.NewAIObj.BestStrategy.Data5(EnemySignt) = Game.NewAIObj.CorpsLoc(tListItem.ID)
            Else
                ' A step is valid only if it lies in 1..AreaCount and differs from the step before
                ' it. The first invalid entry ends the prompts, and the remaining steps repeat the
                ' last valid one. For example, entering 4, 7, 7 gives steps 4, 7, 7, 7, 7.
                Game.NewAIObj.BestStrategy.Data2(EnemySignt) = Val(InputBox("STEP 2"))
                If Game.NewAIObj.BestStrategy.Data2(EnemySignt) < 1 Or Game.NewAIObj.BestStrategy.Data2(EnemySignt) > Game.NewAIObj.AreaCount Or Game.NewAIObj.BestStrategy.Data1(EnemySignt) = Game.NewAIObj.BestStrategy.Data2(EnemySignt) Then
                    Game.NewAIObj.BestStrategy.Data2(EnemySignt) = Game.NewAIObj.BestStrategy.Data1(EnemySignt)
                    Game.NewAIObj.BestStrategy.Data3(EnemySignt) = Game.NewAIObj.BestStrategy.Data1(EnemySignt)
                    Game.NewAIObj.BestStrategy.Data4(EnemySignt) = Game.NewAIObj.BestStrategy.Data1(EnemySignt)
                    Game.NewAIObj.BestStrategy.Data5(EnemySignt) = Game.NewAIObj.BestStrategy.Data1(EnemySignt)
                Else
                    Game.NewAIObj.BestStrategy.Data3(EnemySignt) = Val(InputBox("STEP 3"))
                    If Game.NewAIObj.BestStrategy.Data3(EnemySignt) < 1 Or Game.NewAIObj.BestStrategy.Data3(EnemySignt) > Game.NewAIObj.AreaCount Or Game.NewAIObj.BestStrategy.Data2(EnemySignt) = Game.NewAIObj.BestStrategy.Data3(EnemySignt) Then
                        Game.NewAIObj.BestStrategy.Data3(EnemySignt) = Game.NewAIObj.BestStrategy.Data2(EnemySignt)
                        Game.NewAIObj.BestStrategy.Data4(EnemySignt) = Game.NewAIObj.BestStrategy.Data2(EnemySignt)
                        Game.NewAIObj.BestStrategy.Data5(EnemySignt) = Game.NewAIObj.BestStrategy.Data2(EnemySignt)
                    Else
                        Game.NewAIObj.BestStrategy.Data4(EnemySignt) = Val(InputBox("STEP 4"))
                        If Game.NewAIObj.BestStrategy.Data4(EnemySignt) < 1 Or Game.NewAIObj.BestStrategy.Data4(EnemySignt) > Game.NewAIObj.AreaCount Or Game.NewAIObj.BestStrategy.Data3(EnemySignt) = Game.NewAIObj.BestStrategy.Data4(EnemySignt) Then
                            Game.NewAIObj.BestStrategy.Data4(EnemySignt) = Game.NewAIObj.BestStrategy.Data3(EnemySignt)
                            Game.NewAIObj.BestStrategy.Data5(EnemySignt) = Game.NewAIObj.BestStrategy.Data3(EnemySignt)
                        Else
                            Game.NewAIObj.BestStrategy.Data5(EnemySignt) = Val(InputBox("STEP 5"))
                            If Game.NewAIObj.BestStrategy.Data5(EnemySignt) < 1 Or Game.NewAIObj.BestStrategy.Data5(EnemySignt) > Game.NewAIObj.AreaCount Or Game.NewAIObj.BestStrategy.Data4(EnemySignt) = Game.NewAIObj.BestStrategy.Data5(EnemySignt) Then
                                Game.NewAIObj.BestStrategy.Data5(EnemySignt) = Game.NewAIObj.BestStrategy.Data4(EnemySignt)
                            End If
                        End If
                    End If
                End If
            End If

            ' The stance is stored in Data1 of the record keyed by group index + 99000.
            EnemySignt = Game.NewAIObj.BestStrategy.FindNr(tListItem.ID + 99000, -1, -1, -1, -1, -1)
            Game.NewAIObj.BestStrategy.Data1(EnemySignt) = Val(InputBox("STANCE"))
            ' Only stances 1 and 3 are kept; any other input, for example 2 or empty text, becomes
            ' 1.
            If Game.NewAIObj.BestStrategy.Data1(EnemySignt) = 1 Or Game.NewAIObj.BestStrategy.Data1(EnemySignt) = 3 Then
            Else
                Game.NewAIObj.BestStrategy.Data1(EnemySignt) = 1
            End If

            Me.Show()
            Me.Focus()
        End If

        ListBox3.Items.Clear()
        ' As in the listing in Initialize, this rebuild skips groups whose FindNr lookup returns
        ' -1, so ListBox3 can become shorter than the group list.
        For i = 0 To Game.NewAIObj.GroupCounter
            oldturn = Game.Data.Turn
            Game.Data.Turn = Game.EditObj.TempAIRegime
            EnemySignt = Game.NewAIObj.BestStrategy.FindNr(i, -1, -1, -1, -1, -1)
            If EnemySignt > -1 Then
                txt = Game.NewAIObj.GroupName(i) & ") STEP1 = " & Game.NewAIObj.GetAreaName(Game.NewAIObj.BestStrategy.Data1(EnemySignt), True)
                txt = txt & ", STEP2 = " & Game.NewAIObj.GetAreaName(Game.NewAIObj.BestStrategy.Data2(EnemySignt), True)
                txt = txt & ", STEP3 = " & Game.NewAIObj.GetAreaName(Game.NewAIObj.BestStrategy.Data3(EnemySignt), True)
                txt = txt & ", STEP4 = " & Game.NewAIObj.GetAreaName(Game.NewAIObj.BestStrategy.Data4(EnemySignt), True)
                txt = txt & ", STEP5 = " & Game.NewAIObj.GetAreaName(Game.NewAIObj.BestStrategy.Data5(EnemySignt), True)

                EnemySignt = Game.NewAIObj.BestStrategy.FindNr(i + 99000, -1, -1, -1, -1, -1)
                txt = txt & ", STANCE = " & Str(Game.NewAIObj.BestStrategy.Data1(EnemySignt))
                ListBox3.Items.Add(New ListItem(i, Game.NewAIObj.GroupName(i) & "...." & txt, ""))
            End If
            Game.Data.Turn = oldturn
        Next i

    End Sub

    ''' <summary>
    ''' Recalculates the score of the current BestStrategy, including any manual changes made
    ''' through Button5, and shows the score followed by the log of that calculation.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Dim i As Integer
        Dim txt As String
        Dim oldturn, Score As Integer

        oldturn = Game.Data.Turn
        ' Everything from the event checks to the scoring runs with Turn set to the analysed
        ' regime.
        Game.Data.Turn = Game.EditObj.TempAIRegime

        ' DoCheckEvents is called with 1, 2, 3 and 4 in that order before the strategy inputs are
        ' set up.
        Game.EventRelatedObj.DoCheckEvents(1)
        Game.EventRelatedObj.DoCheckEvents(2)
        Game.EventRelatedObj.DoCheckEvents(3)
        Game.EventRelatedObj.DoCheckEvents(4)

        ' SetFindBestStrategyStuff and MakeCorpsAndAreaAssesment run before GetStrategyScore. The
        ' log is emptied between them, so only the assessment and scoring appear in the output.
        Game.NewAIObj.SetFindBestStrategyStuff()
        Game.NewAIObj.LogCounter = -1
        Game.NewAIObj.LogCounter2 = -1
        Game.NewAIObj.MakeCorpsAndAreaAssesment()
        ' The strategy scored is BestStrategy as it now stands, with a factor of 1.0 passed as the
        ' third argument.
        Score = Game.NewAIObj.GetStrategyScore(Game.NewAIObj.BestStrategy, True, 1.0!) 'True-->write logfile
        Game.Data.Turn = oldturn
        TextBox1.Text = "SCORE = " & Str(Score) & vbNewLine & vbNewLine
        ' Collects the log lines in txt and assigns them to the box once, after the score line.
        For i = 0 To Game.NewAIObj.LogCounter
            txt = txt & Game.NewAIObj.LogTxt(i) & vbNewLine
        Next
        TextBox1.Text = TextBox1.Text & txt
    End Sub
End Class
