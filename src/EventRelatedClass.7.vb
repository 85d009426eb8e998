Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Sets the production modifier of one people group (pplgroup) for people entry pplnr.
    ''' </summary>
    Public Sub ExecChangeProdMod(ByVal pplnr As Integer, ByVal pplgroup As Integer, ByVal newpercent As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' The "/" operator divides as floating point, so a whole-number percentage becomes a
        ' fraction: newpercent 150 gives 1.5, and 0 gives 0.
        game.Data.PeopleObj(pplnr).ProdMod(pplgroup) = newpercent / 100
    End Sub


    ''' <summary>
    ''' Expands placeholder tags in datastring, then appends the text as a new message for one
    ''' regime, two regimes, or every regime. It can also make the text the scenario description.
    ''' Each tag is written as [tag]number[/tag]. Only the first opening tag and the first closing
    ''' tag of each kind are matched. A replacement happens only when that closing tag lies after
    ''' the opening tag.
    ''' </summary>
    Public Sub ExecMessage2(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal overwritescndesc As Integer, ByVal eventpicnr As Integer, ByVal datastring As String)
        Dim regnr, messnr, changed As Integer
        Dim temps1, temps2, temps3 As String
        Dim startpos, endpos, nr, commapos, nr2 As Integer

        ' changed starts at 1 so each loop runs at least once. Each loop repeats until a full pass
        ' makes no replacement.
        changed = 1
        Do Until changed = 0
            changed = 0
            ' Temp strings are expanded first. Any tags inside a temp string are then resolved by
            ' the passes below.
            startpos = InStr(datastring, "[tempstring]")
            If startpos > 0 Then
                endpos = InStr(datastring, "[/tempstring]")
                If endpos > startpos And endpos > 0 Then
                    temps1 = Mid(datastring, startpos + Len("[tempstring]"), endpos - (startpos + Len("[tempstring]")))
                    ' Val reads the leading digits of the tag body, so an empty or non-numeric
                    ' body gives index 0.
                    nr = Val(temps1)
                    temps3 = game.Data.RealTempString(nr)
                    temps2 = Left(datastring, startpos - 1) + temps3 + Mid(datastring, endpos + Len("[/tempstring]"))
                    datastring = temps2
                    changed = 1
                End If
            End If
        Loop
        ' Worked example: in "Hello [tempvar]3[/tempvar]!" the tag starts at 7 and its body starts
        ' at 16, which is 7 plus the 9 characters of "[tempvar]". The closing tag sits at 17, so
        ' the body is 1 character long, "3". If TempVar(3) is 12, the result is "Hello 12!".
        changed = 1
        Do Until changed = 0
            changed = 0
            startpos = InStr(datastring, "[tempvar]")
            If startpos > 0 Then
                endpos = InStr(datastring, "[/tempvar]")
                If endpos > startpos And endpos > 0 Then
                    temps1 = Mid(datastring, startpos + Len("[tempvar]"), endpos - (startpos + Len("[tempvar]")))
                    nr = Val(temps1)
                    ' Str puts a leading space before non-negative numbers, and Trim removes it so
                    ' the value fits tightly into the sentence.
                    temps3 = Trim(Str(game.Data.TempVar(nr)))
                    temps2 = Left(datastring, startpos - 1) + temps3 + Mid(datastring, endpos + Len("[/tempvar]"))
                    datastring = temps2
                    changed = 1
                End If
            End If
        Loop
        ' This loop handles several tag kinds, one occurrence of each per pass. It keeps repeating
        ' as long as any of them changed the text.
        changed = 1
        Do Until changed = 0
            changed = 0
            startpos = InStr(datastring, "[gamevar]")
            If startpos > 0 Then
                endpos = InStr(datastring, "[/gamevar]")
                If endpos > startpos And endpos > 0 Then
                    temps1 = Mid(datastring, startpos + Len("[gamevar]"), endpos - (startpos + Len("[gamevar]")))
                    nr = Val(temps1)
                    temps3 = Trim(Str(game.Data.GameSlot(nr)))
                    temps2 = Left(datastring, startpos - 1) + temps3 + Mid(datastring, endpos + Len("[/gamevar]"))
                    datastring = temps2
                    changed = 1
                End If
            End If

            startpos = InStr(datastring, "[regimename]")
            If startpos > 0 Then
                endpos = InStr(datastring, "[/regimename]")
                If endpos > startpos And endpos > 0 Then
                    temps1 = Mid(datastring, startpos + Len("[regimename]"), endpos - (startpos + Len("[regimename]")))
                    nr = Val(temps1)
                    temps3 = game.Data.RegimeObj(nr).Name
                    temps2 = Left(datastring, startpos - 1) + temps3 + Mid(datastring, endpos + Len("[/regimename]"))
                    datastring = temps2
                    changed = 1
                End If
            End If

            startpos = InStr(datastring, "[unitname]")
            If startpos > 0 Then
                endpos = InStr(datastring, "[/unitname]")
                If endpos > startpos And endpos > 0 Then
                    temps1 = Mid(datastring, startpos + Len("[unitname]"), endpos - (startpos + Len("[unitname]")))
                    nr = Val(temps1)
                    temps3 = game.Data.UnitObj(nr).Name
                    temps2 = Left(datastring, startpos - 1) + temps3 + Mid(datastring, endpos + Len("[/unitname]"))
                    datastring = temps2
                    changed = 1
                End If
            End If

            ' Uses the name of the linked historical unit when the unit has one (Historical above
            ' -1). Otherwise it falls back to the unit's own name.
            startpos = InStr(datastring, "[hisname]")
            If startpos > 0 Then
                endpos = InStr(datastring, "[/hisname]")
                If endpos > startpos And endpos > 0 Then
                    temps1 = Mid(datastring, startpos + Len("[hisname]"), endpos - (startpos + Len("[hisname]")))
                    nr = Val(temps1)
                    If game.Data.UnitObj(nr).Historical > -1 Then
                        nr = game.Data.UnitObj(nr).Historical
                        temps3 = game.Data.HistoricalUnitObj(nr).Name
                    Else
                        temps3 = game.Data.UnitObj(nr).Name
                    End If
                    temps2 = Left(datastring, startpos - 1) + temps3 + Mid(datastring, endpos + Len("[/hisname]"))
                    datastring = temps2
                    changed = 1
                End If
            End If

            ' Uses the linked historical unit's CommanderName. A unit without a historical link
            ' gets its own unit name instead.
            startpos = InStr(datastring, "[commander]")
            If startpos > 0 Then
                endpos = InStr(datastring, "[/commander]")
                If endpos > startpos And endpos > 0 Then
                    temps1 = Mid(datastring, startpos + Len("[commander]"), endpos - (startpos + Len("[commander]")))
                    nr = Val(temps1)
                    If game.Data.UnitObj(nr).Historical > -1 Then
                        nr = game.Data.UnitObj(nr).Historical
                        temps3 = game.Data.HistoricalUnitObj(nr).CommanderName
                    Else
                        temps3 = game.Data.UnitObj(nr).Name
                    End If
                    temps2 = Left(datastring, startpos - 1) + temps3 + Mid(datastring, endpos + Len("[/commander]"))
                    datastring = temps2
                    changed = 1
                End If
            End If

            'check for dynamic historical events portraits
            startpos = InStr(datastring, "[portrait]")
            ' The portrait tag adds no text and is always removed. It only changes eventpicnr, and
            ' only when the unit has a historical link. For example, historical index 7 gives
            ' picture 10007. Without a link, the caller's eventpicnr is kept.
            If startpos > 0 Then
                endpos = InStr(datastring, "[/portrait]")
                If endpos > startpos And endpos > 0 Then
                    temps1 = Mid(datastring, startpos + Len("[portrait]"), endpos - (startpos + Len("[portrait]")))
                    nr = Val(temps1)
                    If game.Data.UnitObj(nr).Historical > -1 Then
                        nr = game.Data.UnitObj(nr).Historical
                        eventpicnr = 10000 + nr
                    End If
                    temps2 = Left(datastring, startpos - 1) + Mid(datastring, endpos + Len("[/portrait]"))
                    datastring = temps2
                    changed = 1
                End If
            End If

            ' The body is "regime,slot", for example "2,5", which reads RegimeSlot(5) of regime 2.
            startpos = InStr(datastring, "[regimevar]")
            If startpos > 0 Then
                endpos = InStr(datastring, "[/regimevar]")
                If endpos > startpos And endpos > 0 Then
                    temps1 = Mid(datastring, startpos + Len("[regimevar]"), endpos - (startpos + Len("[regimevar]")))
                    ' Without a comma, changed is not set and the tag stays in the text as
                    ' written.
                    commapos = InStr(temps1, ",")
                    If commapos > 0 Then
                        temps3 = Left(temps1, commapos - 1)
                        nr = Val(temps3)
                        temps3 = Mid(temps1, commapos + 1)
                        nr2 = Val(temps3)
                        temps3 = Trim(Str(game.Data.RegimeObj(nr).RegimeSlot(nr2)))
                        temps2 = Left(datastring, startpos - 1) + temps3 + Mid(datastring, endpos + Len("[/regimevar]"))
                        datastring = temps2
                        changed = 1
                    End If
                End If
            End If

            ' The body is two numbers split at the comma. Both numbers, together with
            ' game.EditObj.EventMap, are passed to GetHexName.
            startpos = InStr(datastring, "[hexname]")
            If startpos > 0 Then
                endpos = InStr(datastring, "[/hexname]")
                If endpos > startpos And endpos > 0 Then
                    temps1 = Mid(datastring, startpos + Len("[hexname]"), endpos - (startpos + Len("[hexname]")))
                    commapos = InStr(temps1, ",")
                    If commapos > 0 Then
                        temps3 = Left(temps1, commapos - 1)
                        nr = Val(temps3)
                        temps3 = Mid(temps1, commapos + 1)
                        nr2 = Val(temps3)
                        temps3 = game.HandyFunctionsObj.GetHexName(nr, nr2, game.EditObj.EventMap)
                        temps2 = Left(datastring, startpos - 1) + temps3 + Mid(datastring, endpos + Len("[/hexname]"))
                        datastring = temps2
                        changed = 1
                    End If
                End If
            End If
        Loop

        ' Dates are expanded last, so a [date] tag produced by an earlier replacement is still
        ' handled.
        changed = 1
        Do Until changed = 0
            changed = 0
            startpos = InStr(datastring, "[date]")
            If startpos > 0 Then
                endpos = InStr(datastring, "[/date]")
                If endpos > startpos And endpos > 0 Then
                    ' When AlternateRound is 0 or less, the [date] tag is left in the text and
                    ' this loop stops after one pass.
                    If game.Data.AlternateRound > 0 Then
                        temps1 = Mid(datastring, startpos + Len("[date]"), endpos - (startpos + Len("[date]")))
                        nr = Val(temps1)
                        ' A new DateTime starts at the first day of year 1. Adding year-1, month-1
                        ' and day-1 in that order rebuilds StartData without ever forming an
                        ' invalid day and month pair.
                        Dim newdate As New DateTime
                        newdate = newdate.AddYears(game.Data.StartData.Year - 1)
                        newdate = newdate.AddMonths(game.Data.StartData.Month - 1)
                        newdate = newdate.AddDays(game.Data.StartData.Day - 1)
                        ' An AlternateRound of 31 means one calendar month per round, so round nr
                        ' adds nr-1 months. Any other value counts days: with AlternateRound 7,
                        ' round 5 lands 28 days after the start.
                        If game.Data.AlternateRound = 31 Then
                            newdate = newdate.AddMonths((nr - 1) * 1)
                        Else
                            ' This TimeSpan constructor takes days, hours, minutes and seconds, so
                            ' only whole days are added.
                            Dim span As New TimeSpan((nr - 1) * game.Data.AlternateRound, 0, 0, 0)
                            newdate = newdate.Add(span)
                        End If
                        temps3 = game.HandyFunctionsObj.GetMonth(newdate.Month) + " " + Trim(Str(newdate.Day))
                        ' The year is shown only when AlternateRound is above 2. At one or two per
                        ' round, only the month and day appear.
                        If game.Data.AlternateRound > 2 Then temps3 = temps3 + ", " + Trim(Str(newdate.Year))
                        temps2 = Left(datastring, startpos - 1) + temps3 + Mid(datastring, endpos + Len("[/date]"))
                        datastring = temps2
                        changed = 1
                    End If
                End If
            End If

        Loop

        ' A regnr1 of -1 sends the message to every regime from 0 through RegimeCounter inclusive.
        If regnr1 = -1 Then
            For regnr = 0 To game.Data.RegimeCounter
                ' The counter is raised first, then all seven message arrays are resized to it.
                ' This keeps the arrays the same length, with slot messnr as the new message, and
                ' Preserve keeps the earlier messages.
                game.Data.RegimeObj(regnr).MessCounter += 1
                messnr = game.Data.RegimeObj(regnr).MessCounter
                ReDim Preserve game.Data.RegimeObj(regnr).MessString(messnr)
                ReDim Preserve game.Data.RegimeObj(regnr).MessBackPic(messnr)
                ReDim Preserve game.Data.RegimeObj(regnr).MessFrontPic(messnr)
                ReDim Preserve game.Data.RegimeObj(regnr).MessWav(messnr)
                ReDim Preserve game.Data.RegimeObj(regnr).MesStyle(messnr)
                ReDim Preserve game.Data.RegimeObj(regnr).MesNote(messnr)
                ReDim Preserve game.Data.RegimeObj(regnr).MesNote2(messnr)
                game.Data.RegimeObj(regnr).MessString(messnr) = datastring
                ' The background picture is always -2 for these messages. The front picture is
                ' eventpicnr, which a [portrait] tag may have changed.
                game.Data.RegimeObj(regnr).MessBackPic(messnr) = -2
                game.Data.RegimeObj(regnr).MessFrontPic(messnr) = eventpicnr
                game.Data.RegimeObj(regnr).MessWav(messnr) = game.EditObj.TempEventWav
                game.Data.RegimeObj(regnr).MesStyle(messnr) = game.EditObj.MessageStyle
                game.Data.RegimeObj(regnr).MesNote(messnr) = game.EditObj.MessageNote
                game.Data.RegimeObj(regnr).MesNote2(messnr) = game.EditObj.MessageNote2
            Next
        Else
            regnr = regnr1
            game.Data.RegimeObj(regnr).MessCounter += 1
            messnr = game.Data.RegimeObj(regnr).MessCounter
            ReDim Preserve game.Data.RegimeObj(regnr).MessString(messnr)
            ReDim Preserve game.Data.RegimeObj(regnr).MessBackPic(messnr)
            ReDim Preserve game.Data.RegimeObj(regnr).MessFrontPic(messnr)
            ReDim Preserve game.Data.RegimeObj(regnr).MessWav(messnr)
            ReDim Preserve game.Data.RegimeObj(regnr).MesStyle(messnr)
            ReDim Preserve game.Data.RegimeObj(regnr).MesNote(messnr)
            ReDim Preserve game.Data.RegimeObj(regnr).MesNote2(messnr)
            game.Data.RegimeObj(regnr).MessString(messnr) = datastring
            game.Data.RegimeObj(regnr).MessBackPic(messnr) = -2
            game.Data.RegimeObj(regnr).MessFrontPic(messnr) = eventpicnr
            game.Data.RegimeObj(regnr).MessWav(messnr) = game.EditObj.TempEventWav
            game.Data.RegimeObj(regnr).MesStyle(messnr) = game.EditObj.MessageStyle
            game.Data.RegimeObj(regnr).MesNote(messnr) = game.EditObj.MessageNote
            game.Data.RegimeObj(regnr).MesNote2(messnr) = game.EditObj.MessageNote2
            ' A second regime is optional. If regnr2 equals regnr1, that regime receives the
            ' message twice.
            If regnr2 > -1 Then
                regnr = regnr2
                game.Data.RegimeObj(regnr).MessCounter += 1
                messnr = game.Data.RegimeObj(regnr).MessCounter
                ReDim Preserve game.Data.RegimeObj(regnr).MessString(messnr)
                ReDim Preserve game.Data.RegimeObj(regnr).MessBackPic(messnr)
                ReDim Preserve game.Data.RegimeObj(regnr).MessFrontPic(messnr)
                ReDim Preserve game.Data.RegimeObj(regnr).MessWav(messnr)
                ReDim Preserve game.Data.RegimeObj(regnr).MesStyle(messnr)
                ReDim Preserve game.Data.RegimeObj(regnr).MesNote(messnr)
                ReDim Preserve game.Data.RegimeObj(regnr).MesNote2(messnr)
                game.Data.RegimeObj(regnr).MessString(messnr) = datastring
                game.Data.RegimeObj(regnr).MessBackPic(messnr) = -2
                game.Data.RegimeObj(regnr).MessFrontPic(messnr) = eventpicnr
                game.Data.RegimeObj(regnr).MessWav(messnr) = game.EditObj.TempEventWav
                game.Data.RegimeObj(regnr).MesStyle(messnr) = game.EditObj.MessageStyle
                game.Data.RegimeObj(regnr).MesNote(messnr) = game.EditObj.MessageNote
                game.Data.RegimeObj(regnr).MesNote2(messnr) = game.EditObj.MessageNote2
            End If
        End If

        ' Any positive value replaces the scenario description with the fully expanded text.
        If overwritescndesc > 0 Then
            game.Data.Description = datastring
        End If

        ' Only the sound is cleared after queueing, so the next message starts without one unless
        ' it is set again. MessageStyle and both notes carry over to later messages.
        game.EditObj.TempEventWav = ""


    End Sub


    ''' <summary>
    ''' Sets the Blocked flag on event eventnr. Only the first argument is read.
    ''' </summary>
    Public Sub ExecBlockEvent(ByVal eventnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        game.Data.EventObj(eventnr).Blocked = True
    End Sub


    ''' <summary>
    ''' Stores datastring as the new regime name exactly as given, with no tag expansion. Any
    ''' [regimename] tag expanded after this call picks up the new name.
    ''' </summary>
    Public Sub ExecChangeRegimeName(ByVal regnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        game.Data.RegimeObj(regnr).Name = datastring
    End Sub
End Class
