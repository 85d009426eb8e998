Partial Public Class EventRelatedClass
''' <summary>
''' Owning game whose Data and EditObj hold every variable, event and message field the script
''' commands read and write.
''' </summary>
Dim game As GameClass
''' <summary>
''' When True, DoCheckSpecificEvent copies temp slots 900 to 999 from functiontemp and functiontemps
''' after clearing the temp variables.
''' </summary>
Dim functioncall As Boolean
''' <summary>
''' Holds 1000 entries, but only indices 900 to 999 are read here.
''' </summary>
Dim functiontemp(999) As Integer
Dim functiontemps(999) As String


Public Sub New(ByVal tgame As GameClass)
    game = tgame
End Sub

    ''' <summary>
    ''' Runs every unblocked event whose CheckMode matches, in index order; an EventCounter of -1
    ''' means there are no events.
    ''' </summary>
    Public Sub DoCheckEvents(ByVal checkMode As Integer)
        If game.Data.EventCounter = -1 Then Exit Sub
        For i As Integer = 0 To game.Data.EventCounter
            If game.Data.EventObj(i).CheckMode = checkMode AndAlso game.Data.EventObj(i).Blocked = False Then
                ' A RuleVar(815) of 0 disables category filtering; any other value runs only
                ' events of that category.
                If game.Data.RuleVar(815) = 0 Or game.Data.RuleVar(815) = game.Data.EventObj(i).Category Then
                    DoCheckSpecificEvent(i)
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Interprets the command list of event enr from top to bottom, with flow control done by
    ''' moving executionCounter. Each optional argument left at -1 keeps its temp slot at 0, so
    ''' callers cannot pass a negative value. tv2 and tv3 land in TempVar(4) and TempVar(5), not in
    ''' 2 and 3.
    ''' </summary>
    Public Sub DoCheckSpecificEvent(ByVal enr As Integer, Optional ByVal tv0 As Integer = -1, Optional ByVal tv1 As Integer = -1, _
    Optional ByVal tv2 As Integer = -1, Optional ByVal tv3 As Integer = -1, Optional ByVal tv9 As Integer = -1, _
    Optional ByVal tv7 As Integer = -1, Optional ByVal tv8 As Integer = -1, Optional ByVal tv10 As Integer = -1)
        ' Does nothing if there is no event enr (-1, or past EventCounter as rule 843's default 1 is
        ' in a scenario without event 1) or the event has no commands.
        If enr < 0 Or enr > game.Data.EventCounter Then Exit Sub
        If game.Data.EventObj(enr).CommandCounter = -1 Then Exit Sub

        Dim oldNumber As Integer
        Dim itemValue, itemValue2, itemValue4, Side, skip, executionCounter, maxVar As Integer
        Dim itemString As String
        ' Holds one visit count per command, indices 0 to CommandCounter; the LOOPER logic uses it
        ' to tell a first arrival from a repeat.
        Dim tempcounter(game.Data.EventObj(enr).CommandCounter) As Integer
        game.EditObj.TempHisUnit = -1
        game.EditObj.EventMap = 0
        game.EditObj.MessageStyle = 0
        game.EditObj.MessageNote = ""
        game.EditObj.MessageNote2 = ""

        ' Every run starts with all 1000 temp numbers and strings cleared, so nothing carries over
        ' between events except through regime and game slots.
        maxVar = 0
        Do While maxVar <= 999
            game.Data.TempVar(maxVar) = 0
            game.Data.RealTempString(maxVar) = ""
            maxVar = maxVar + 1
        Loop
        maxVar = 0
        Do While maxVar <= 99
            game.EditObj.RemoveReinforce(maxVar) = 0
            maxVar = maxVar + 1
        Loop

        If tv0 > -1 Then game.Data.TempVar(0) = tv0
        If tv1 > -1 Then game.Data.TempVar(1) = tv1
        If tv2 > -1 Then game.Data.TempVar(4) = tv2
        If tv3 > -1 Then game.Data.TempVar(5) = tv3
        If tv9 > -1 Then game.Data.TempVar(9) = tv9
        If tv7 > -1 Then game.Data.TempVar(7) = tv7
        If tv8 > -1 Then game.Data.TempVar(8) = tv8
        If tv10 > -1 Then game.Data.TempVar(10) = tv10

        ' Slots 2 and 3 get the area coordinates only when both are set; the map index in slot 6
        ' also depends on that.
        If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 Then
            game.Data.TempVar(2) = game.EditObj.AreaX
            game.Data.TempVar(3) = game.EditObj.AreaY
            If game.EditObj.AreaMap > -1 Then game.Data.TempVar(6) = game.EditObj.AreaMap
        End If

        ' Runs after the clearing and argument setup, so the saved values override any argument
        ' that also targets slots 900 to 999.
        If functioncall = True Then
            maxVar = 900
            Do While maxVar <= 999
                game.Data.TempVar(maxVar) = functiontemp(maxVar)
                game.Data.RealTempString(maxVar) = functiontemps(maxVar)
                maxVar = maxVar + 1
            Loop
        End If

        executionCounter = 0

        Do
            ' Type 1 is a Check: the block up to its matching type 2 runs only when the comparison
            ' holds.
            If game.Data.EventObj(enr).CommandList(executionCounter).type = 1 Then
                'Checks
                skip = 0
                itemValue = GetItemValue(enr, executionCounter, 0)
                Side = game.Data.EventObj(enr).CommandList(executionCounter).Data(1, 1)
                itemValue2 = GetItemValue(enr, executionCounter, 2)
                ' Side 1 passes when the first value is greater, 2 when less, 3 when equal. Any
                ' other Side leaves skip at 0, so the block is always skipped.
                If Side = 1 Then
                    If itemValue > itemValue2 Then
                        skip = 1
                    End If
                ElseIf Side = 2 Then
                    If itemValue < itemValue2 Then
                        skip = 1
                    End If
                ElseIf Side = 3 Then
                    If itemValue = itemValue2 Then
                        skip = 1
                    End If
                End If

                ' Finds the matching EndCheck by counting nesting: a nested Check adds 1 and an
                ' EndCheck subtracts 1. For commands 0 Check, 1 Check, 2 EndCheck, 3 EndCheck, the
                ' count goes 1, 0, -1 from index 0, so executionCounter becomes 3 and the +1 at
                ' the loop's end resumes after it.
                If skip = 0 Then
                    If executionCounter < game.Data.EventObj(enr).CommandCounter Then
                        maxVar = 0
                        For i2 As Integer = executionCounter + 1 To game.Data.EventObj(enr).CommandCounter
                            If game.Data.EventObj(enr).CommandList(i2).type = 1 Then maxVar = maxVar + 1
                            If game.Data.EventObj(enr).CommandList(i2).type = 2 Then maxVar = maxVar - 1
                            If maxVar = -1 Then
                                executionCounter = i2
                                Exit For
                            End If
                        Next i2
                        ' If no match is found, the player sees a message and execution carries on
                        ' with the next command.
                        If maxVar <> -1 Then MsgBox("Faulty Event. No EndCheck found. Event Number = " & Str(enr), MsgBoxStyle.OkOnly, "Decisive Campaigns: The Blitzkrieg From Warsaw To Paris")
                    Else
                        MsgBox("Wrong placed Check, no EndCheck. Event Number = " & Str(enr), MsgBoxStyle.OkOnly, "Decisive Campaigns: The Blitzkrieg From Warsaw To Paris")
                    End If
                End If

            ElseIf game.Data.EventObj(enr).CommandList(executionCounter).type = 2 Then
                'Check ends, do nothing
            ElseIf game.Data.EventObj(enr).CommandList(executionCounter).type = 3 Then
                'Execute
                ExecuteExec(enr, executionCounter)
            ElseIf game.Data.EventObj(enr).CommandList(executionCounter).type = 4 Then
                'SetVar
                With game.Data.EventObj(enr).CommandList(executionCounter)
                    ' Data(0,1) picks the target: 1 a temp variable, 2 a regime slot (regime
                    ' Data(0,2), slot Data(0,3)), 3 a game slot, 7 a temp string. Data(1,1) picks
                    ' the operation: 1 set, 2 add, 3 subtract, 4 divide, 5 multiply.
                    If .Data(0, 1) = 1 Then
                        Side = .Data(1, 1)
                        ' Val parses the item value as a number.
                        itemValue4 = Val(GetItemValue(enr, executionCounter, 2))
                        If Side = 1 Then
                            game.Data.TempVar(.Data(0, 2)) = itemValue4
                        ElseIf Side = 2 Then
                            game.Data.TempVar(.Data(0, 2)) += itemValue4
                        ElseIf Side = 3 Then
                            game.Data.TempVar(.Data(0, 2)) -= itemValue4
                        ElseIf Side = 4 Then
                            ' A zero divisor is treated as 1, so dividing by zero leaves the value
                            ' unchanged.
                            If itemValue4 = 0 Then itemValue4 = 1
                            ' Int rounds down, so 7 divided by 2 stores 3 and -7 divided by 2
                            ' stores -4.
                            game.Data.TempVar(.Data(0, 2)) = Int(game.Data.TempVar(.Data(0, 2)) / itemValue4)
                        ElseIf Side = 5 Then
                            game.Data.TempVar(.Data(0, 2)) = Int(game.Data.TempVar(.Data(0, 2)) * itemValue4)
                        End If

                    ElseIf .Data(0, 1) = 2 Then
                        Side = .Data(1, 1)
                        itemValue4 = Val(GetItemValue(enr, executionCounter, 2))
                        If Side = 1 Then
                            game.Data.RegimeObj(.Data(0, 2)).RegimeSlot(.Data(0, 3)) = itemValue4
                        ElseIf Side = 2 Then
                            game.Data.RegimeObj(.Data(0, 2)).RegimeSlot(.Data(0, 3)) += itemValue4
                        ElseIf Side = 3 Then
                            game.Data.RegimeObj(.Data(0, 2)).RegimeSlot(.Data(0, 3)) -= itemValue4
                        ElseIf Side = 4 Then
                            ' Same zero-divisor and rounding rules as for temp variables.
                            If itemValue4 = 0 Then itemValue4 = 1
                            game.Data.RegimeObj(.Data(0, 2)).RegimeSlot(.Data(0, 3)) = Int(game.Data.RegimeObj(.Data(0, 2)).RegimeSlot(.Data(0, 3)) / itemValue4)
                        ElseIf Side = 5 Then
                            game.Data.RegimeObj(.Data(0, 2)).RegimeSlot(.Data(0, 3)) = Int(game.Data.RegimeObj(.Data(0, 2)).RegimeSlot(.Data(0, 3)) * itemValue4)
                        End If
                    ElseIf .Data(0, 1) = 3 Then
                        Side = .Data(1, 1)
                        itemValue4 = Val(GetItemValue(enr, executionCounter, 2))
                        If Side = 1 Then
                            game.Data.GameSlot(.Data(0, 2)) = itemValue4
                        ElseIf Side = 2 Then
                            game.Data.GameSlot(.Data(0, 2)) += itemValue4
                        ElseIf Side = 3 Then
                            game.Data.GameSlot(.Data(0, 2)) -= itemValue4
                        ElseIf Side = 4 Then
                            ' Same zero-divisor and rounding rules as for temp variables.
                            If itemValue4 = 0 Then itemValue4 = 1
                            game.Data.GameSlot(.Data(0, 2)) = Int(game.Data.GameSlot(.Data(0, 2)) / itemValue4)
                        ElseIf Side = 5 Then
                            game.Data.GameSlot(.Data(0, 2)) = Int(game.Data.GameSlot(.Data(0, 2)) * itemValue4)
                        End If
                    ' Strings support only set (1) and append (2); other Side values do nothing.
                    ElseIf .Data(0, 1) = 7 Then
                        Side = .Data(1, 1)
                        itemString = GetItemValue(enr, executionCounter, 2)
                        If Side = 1 Then
                            game.Data.RealTempString(.Data(0, 2)) = itemString
                        ElseIf Side = 2 Then
                            game.Data.RealTempString(.Data(0, 2)) &= itemString
                        End If
                    End If
                End With
            ElseIf game.Data.EventObj(enr).CommandList(executionCounter).type = 5 Then
                'LOOPER
                maxVar = game.Data.EventObj(enr).CommandList(executionCounter).Data(0, 0)
                ' Item 1 is the start value and item 2 the end value. The temp variable numbered
                ' Data(0,0) serves as the loop counter.
                itemValue = GetItemValue(enr, executionCounter, 1)
                itemValue2 = GetItemValue(enr, executionCounter, 2)
                ' On first arrival the counter is set to the start value without comparing it to
                ' the end, so the body always runs at least once. With start 1 and end 3 the body
                ' runs with 1, 2 and 3, and the fourth arrival makes 4 > 3 and exits.
                If tempcounter(executionCounter) = 0 Then
                    game.Data.TempVar(maxVar) = itemValue
                Else
                    game.Data.TempVar(maxVar) += 1
                    If game.Data.TempVar(maxVar) > itemValue2 Then
                        'Loop Finished

                        If executionCounter < game.Data.EventObj(enr).CommandCounter Then
                            ' Finds the matching ENDLOOP by nesting count over LOOPER (+1) and
                            ' ENDLOOP (-1) commands, then continues after it.
                            maxVar = 0
                            For i2 As Integer = executionCounter + 1 To game.Data.EventObj(enr).CommandCounter
                                If game.Data.EventObj(enr).CommandList(i2).type = 5 Then maxVar = maxVar + 1
                                If game.Data.EventObj(enr).CommandList(i2).type = 6 Then maxVar = maxVar - 1
                                If maxVar = -1 Then
                                    executionCounter = i2
                                    Exit For
                                End If
                            Next i2
                            If maxVar <> -1 Then MsgBox("Fawlty Event. No EndCheck found.", MsgBoxStyle.OkOnly, "Decisive Campaigns: The Blitzkrieg From Warsaw To Paris")
                        Else
                            MsgBox("Wrong placed LOOPER", MsgBoxStyle.OkOnly, "Decisive Campaigns: The Blitzkrieg From Warsaw To Paris")
                        End If
                    End If
                End If

            ElseIf game.Data.EventObj(enr).CommandList(executionCounter).type = 6 Then
                'ENDLOOP
                If executionCounter > 0 Then
                    maxVar = 0
                    For i2 As Integer = executionCounter - 1 To 0 Step -1
                        If game.Data.EventObj(enr).CommandList(i2).type = 6 Then maxVar = maxVar + 1
                        If game.Data.EventObj(enr).CommandList(i2).type = 5 Then maxVar = maxVar - 1
                        If maxVar = -1 Then
                            ' Points one command before the LOOPER so the increment at the loop's
                            ' end lands on the LOOPER itself, which then runs its repeat branch.
                            executionCounter = i2 - 1
                            Exit For
                        End If
                        ' Counters of commands inside the loop body are cleared so inner LOOPERs
                        ' start fresh on each outer pass. The matched LOOPER exits before this
                        ' line, so its own count is kept.
                        tempcounter(i2) = 0
                    Next i2
                    If maxVar <> -1 Then MsgBox("Fawlty Event. No EndCheck found.", MsgBoxStyle.OkOnly, "Decisive Campaigns: The Blitzkrieg From Warsaw To Paris")
                Else
                    MsgBox("END LOOP at wrong place", MsgBoxStyle.OkOnly, "Decisive Campaigns: The Blitzkrieg From Warsaw To Paris")
                End If
            End If
            ' Guards the case of a LOOPER at index 0, where the ENDLOOP jump leaves
            ' executionCounter at -1.
            If executionCounter > -1 Then
                tempcounter(executionCounter) += 1
            End If
            ' Execution also stops if the event list is emptied (EventCounter -1) while commands
            ' are running.
            executionCounter = executionCounter + 1
        Loop Until game.Data.EventCounter = -1 OrElse executionCounter > game.Data.EventObj(enr).CommandCounter

        ' The reinforcement removal flags are cleared again after the script, so any set by
        ' commands do not outlive this event.
        maxVar = 0
        Do While maxVar <= 99
            game.EditObj.RemoveReinforce(maxVar) = 0
            maxVar = maxVar + 1
        Loop

        ' Runs after every event, because the commands may have changed values the production
        ' prognosis depends on.
        game.ProcessingObj.LocationProductionPrognosis()
    End Sub
End Class
