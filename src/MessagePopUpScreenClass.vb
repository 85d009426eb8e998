''' <summary>
''' The pop-up screen Form1 opens for screen 10, one 810x610 window in the middle of the screen.
''' EditObj.PopupValue picks the window: 1 is the hex pick of an action card
''' (MapSelectWindowClass); 0 shows the messages of the regime whose turn it is from
''' EditObj.FromMessage on; 2 shows the card EditObj.HandCard, 3 plays that card of the selected
''' unit on a unit picked from those its pre-event marked (UnitSelectWindowClass), 4 shows the
''' officer of the selected unit and 6 the troops EditObj.SFSelected of the selected unit. The
''' windows close the pop-up with command 6; Form1 then calls EditObj.MyDelegate so the opener can
''' refresh.
''' </summary>
Public Class MessagePopUpScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND1, tformref)
        Dim x As Integer = (Game.ScreenWidth - 810) / 2
        Dim y As Integer = (Game.ScreenHeight - 610) / 2
        If Game.EditObj.PopupValue = 1 Then
            AddWindow(New MapSelectWindowClass(Game), x, y, 810, 610)
        ElseIf Game.EditObj.PopupValue = 3 Then
            AddWindow(New UnitSelectWindowClass(Game), x, y, 810, 610)
        Else
            AddWindow(New MessageWindowClass(Game), x, y, 810, 610)
        End If
    End Sub

    ''' <summary>
    ''' The plain pop-up window: a title, an optional picture and a wrapped text, with one button.
    ''' For messages the button steps to the next message while there is one, else it closes.
    ''' </summary>
    Private Class MessageWindowClass
        Inherits WindowClass

        Private okid As Integer
        Private textid As Integer
        ''' <summary>
        ''' Message of the turn regime now shown (PopupValue 0).
        ''' </summary>
        Private MessNr As Integer

        Public Sub New(ByRef tgame As GameClass)
            MyBase.New(tgame, 810, 610, -1, tgame.BACKGROUND810, False, 0, True, "", True, Nothing, -1, -1, False)
            MessNr = game.EditObj.FromMessage
            If MessNr < 0 Or MessNr > game.Data.RegimeObj(game.Data.Turn).MessCounter Then MessNr = game.Data.RegimeObj(game.Data.Turn).MessCounter
            ViewMessage()
        End Sub

        ''' <summary>
        ''' Draws the window afresh for the current pop-up value (and message).
        ''' </summary>
        Private Sub ViewMessage()
            Dim title As String = ""
            Dim txt As String = ""
            Dim pic As Bitmap = Nothing
            Dim hisnr As Integer = -1
            Dim unr As Integer = game.EditObj.UnitSelected
            Dim button As String = "OK"
            If okid > 0 Then RemoveSubPart(okid)
            If textid > 0 Then RemoveSubPart(textid)
            NewBackGroundAndClearAll(810, 610)

            Select Case game.EditObj.PopupValue
                Case 0
                    title = game.Data.RegimeObj(game.Data.Turn).Name
                    If MessNr > -1 Then txt = game.Data.RegimeObj(game.Data.Turn).MessString(MessNr)
                    If MessNr < game.Data.RegimeObj(game.Data.Turn).MessCounter Then button = "Next"
                Case 2, 3
                    If game.EditObj.HandCard > -1 Then
                        title = game.Data.ActionCardObj(game.EditObj.HandCard).Title
                        txt = game.Data.ActionCardObj(game.EditObj.HandCard).Text
                        pic = game.CustomBitmapObj.DrawActionCard(game.EditObj.HandCard, -1, False)
                    End If
                Case 4
                    If unr > -1 Then
                        hisnr = game.Data.UnitObj(unr).Historical
                        If hisnr > -1 Then
                            title = game.Data.HistoricalUnitObj(hisnr).CommanderName
                            txt = game.Data.HistoricalUnitObj(hisnr).Descript
                        End If
                    End If
                Case 6
                    If unr > -1 AndAlso game.EditObj.SFSelected > -1 AndAlso game.EditObj.SFSelected <= game.Data.UnitObj(unr).SFCount Then
                        Dim sf As Integer = game.Data.UnitObj(unr).SFList(game.EditObj.SFSelected)
                        title = Trim(Str(game.Data.SFObj(sf).Qty)) & " x " & game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Name
                        txt = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Description
                    End If
            End Select

            Dim g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawMod.DrawTextColouredOutline(g, title, New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 40, 15, Color.White, False)
            Dim textwidth As Integer = 730
            If Not IsNothing(pic) Then
                DrawMod.DrawScaled(g, pic, 580, 60, 200, 300, False)
                textwidth = 510
            ElseIf hisnr > -1 Then
                DrawMod.DrawOfficer(g, hisnr, 580, 60, 200, 250)
                textwidth = 510
            End If
            g.Dispose()
            textid = 0
            If Len(txt) > 0 Then
                textid = AddSubPart(New TextAreaClass2(game, textwidth, 24, New Font("Arial", 15, FontStyle.Regular, GraphicsUnit.Pixel), txt, 19, OwnBitmap, 40, 60), 40, 60, textwidth, 24 * 19, 0)
            End If
            okid = AddSubPart(New TextButtonPartClass(button, 200, "", OwnBitmap, 305, 540), 305, 540, 200, 35, 1)
        End Sub

        ''' <summary>
        ''' The button shows the next message when there is one, otherwise closes the pop-up
        ''' (command 6).
        ''' </summary>
        Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
            Dim tempreturn As New WindowReturnClass
            Dim nr As Integer = SubpartNr(okid)
            If x > SubPartX(nr) And x < SubPartX(nr) + SubPartW(nr) And y > SubPartY(nr) And y < SubPartY(nr) + SubPartH(nr) Then
                If game.EditObj.PopupValue = 0 And MessNr < game.Data.RegimeObj(game.Data.Turn).MessCounter Then
                    MessNr = MessNr + 1
                    ViewMessage()
                Else
                    tempreturn.AddCommand(6, 0)
                End If
                tempreturn.SetFlag(True)
            End If
            Return tempreturn
        End Function
    End Class

    ''' <summary>
    ''' PopupValue 3: the hand card EditObj.HandCard of the unit EditObj.UnitSelected (its holder)
    ''' is played on a unit its pre-event marked (TempUnitSelectable; the map draws them
    ''' highlighted). A unit is picked by a click on its hex on the map, as MapSelectWindowClass
    ''' picks hexes, or on its line in the list, which brings it into view. Select plays the card
    ''' as NewAIClass.PlayCards does: EditObj.UnitSelected the picked unit, then
    ''' ProcessingClass.PlayCardByUnit with the holder, which pays the PP and takes the card from
    ''' the hand; the messages it gave follow (PopupValue 0 from FromMessage). Cancel plays nothing.
    ''' Either way the view, the selection (the holder) and the marks are put back.
    ''' </summary>
    Private Class UnitSelectWindowClass
        Inherits WindowClass

        Private mapid, listid, okid, cancelid As Integer
        Private Holder As Integer
        ''' <summary>
        ''' The unit picked, -1 while none is.
        ''' </summary>
        Private Picked As Integer = -1
        Private Units As New ListClass
        ''' <summary>
        ''' View and selection at opening, put back when the pop-up closes.
        ''' </summary>
        Private tSelectX, tSelectY, tCornerX, tCornerY As Integer

        Public Sub New(ByRef tgame As GameClass)
            MyBase.New(tgame, 810, 610, -1, tgame.BACKGROUND810, False, 0, True, "", True, Nothing, -1, -1, False)
            Holder = game.EditObj.UnitSelected
            tSelectX = game.SelectX
            tSelectY = game.SelectY
            tCornerX = game.CornerX
            tCornerY = game.CornerY
            CenterOn(game.SelectX, game.SelectY)
            For u As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(u).TempUnitSelectable Then Units.add(game.Data.UnitObj(u).Name & " (" & game.Data.UnitObj(u).X & "," & game.Data.UnitObj(u).Y & ")", u)
            Next
            Dim g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawMod.DrawTextColouredOutline(g, "Select a highlighted unit", New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 250, 15, Color.White, False)
            DrawMod.DrawScaled(g, game.CustomBitmapObj.DrawActionCard(game.EditObj.HandCard, -1, False), 580, 220, 200, 300, False)
            g.Dispose()
            ViewMessage()
        End Sub

        ''' <summary>
        ''' The view's corner five columns left of and four rows above hex x,y, as
        ''' MapSelectWindowClass centres it.
        ''' </summary>
        Private Sub CenterOn(ByVal x As Integer, ByVal y As Integer)
            game.CornerX = Math.Max(0, x - 5)
            game.CornerY = Math.Max(0, y - 4)
        End Sub

        ''' <summary>
        ''' Builds the map, the list and the buttons afresh; Select only while a unit is picked.
        ''' </summary>
        Private Sub ViewMessage()
            For Each id As Integer In New Integer() {mapid, listid, okid, cancelid}
                If id > 0 Then RemoveSubPart(id)
            Next
            okid = 0
            mapid = AddSubPart(New MapPartClass(550, 480, game, False, 0), 20, 50, 550, 460, 0)
            listid = AddSubPart(New ListSubPartClass(Units, 8, 200, Array.IndexOf(Units.ListData, Picked), game, False, "Units", True, True, 0, False, 50, True, OwnBitmap, 580, 50), 580, 50, 200, 176, 0)
            If Picked > -1 Then okid = AddSubPart(New TextButtonPartClass("Select", 200, "Play the card on " & game.Data.UnitObj(Picked).Name, OwnBitmap, 150, 540), 150, 540, 200, 35, 1)
            cancelid = AddSubPart(New TextButtonPartClass("Cancel", 200, "Keep the card", OwnBitmap, 450, 540), 450, 540, 200, 35, 1)
        End Sub

        ''' <summary>
        ''' The view and the selection as they were, no unit marked.
        ''' </summary>
        Private Sub PutBack()
            game.CornerX = tCornerX
            game.CornerY = tCornerY
            game.SelectX = tSelectX
            game.SelectY = tSelectY
            game.EditObj.UnitSelected = Holder
            For u As Integer = 0 To game.Data.UnitCounter
                game.Data.UnitObj(u).TempUnitSelectable = False
            Next
        End Sub

        ''' <summary>
        ''' Empties the production lines of the turn regime's locations that it can no longer
        ''' produce, and says how many.
        ''' </summary>
        Private Sub CancelLostProduction()
            Dim f As Integer
            For l As Integer = 0 To game.Data.LocCounter
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(l).X, game.Data.LocObj(l).Y).Regime = game.Data.Turn Then
                    For p As Integer = 0 To 3
                        If game.Data.LocObj(l).Production(p) > -1 AndAlso game.HandyFunctionsObj.CanProduceItem(l, game.Data.Turn, game.Data.LocObj(l).Production(p), -1, False, True).result = False Then
                            f += 1
                            game.Data.LocObj(l).Production(p) = -1
                            game.Data.LocObj(l).ProdPointRemainder(p) = 0
                            game.Data.LocObj(l).ProdPercent(p) = 0
                        End If
                    Next
                End If
            Next
            If f > 0 Then MsgBox(Str(f) & " production lines have been cancelled due to this action card being played.", MsgBoxStyle.OkOnly, "Decisive Campaigns: The Blitzkrieg From Warsaw To Paris")
        End Sub

        ''' <summary>
        ''' A hex on the map picks its first marked unit (none when it has none); a line of the list
        ''' picks that unit and shows its hex; Select and Cancel close the pop-up (command 6) or hand
        ''' over to the messages the card gave (command 5, 10).
        ''' </summary>
        Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
            Dim tempreturn As New WindowReturnClass
            For i As Integer = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    Select Case SubPartID(i)
                        Case mapid
                            Dim d As Coordinate = SubPartList(i).ClickMap(x - SubPartX(i), y - SubPartY(i))
                            If Not d.onmap Then Return tempreturn
                            game.SelectX = d.x
                            game.SelectY = d.y
                            Picked = -1
                            With game.Data.MapObj(game.EditObj.MapSelected).HexObj(d.x, d.y)
                                For k As Integer = .UnitCounter To 0 Step -1
                                    If game.Data.UnitObj(.UnitList(k)).TempUnitSelectable Then Picked = .UnitList(k)
                                Next
                            End With
                        Case listid
                            Dim u As Integer = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                            If u > -1 Then
                                Picked = u
                                game.SelectX = game.Data.UnitObj(u).X
                                game.SelectY = game.Data.UnitObj(u).Y
                                CenterOn(game.SelectX, game.SelectY)
                            End If
                        Case cancelid
                            PutBack()
                            tempreturn.AddCommand(6, 0)
                        Case okid
                            Dim fromsave As Integer = game.Data.RegimeObj(game.Data.Turn).MessCounter
                            game.EditObj.UnitSelected = Picked
                            game.ProcessingObj.PlayCardByUnit(Holder, game.EditObj.HandCard)
                            game.EditObj.HandCard = -1
                            PutBack()
                            ' As the other ways of playing a card: a card that loads a game has it
                            ' loaded now, and production lines it made impossible are cancelled.
                            If Len(game.Data.LoadGame) > 0 Then
                                game.FormRef.Cursor = Cursors.WaitCursor
                                Dim tempform As Form = game.FormRef
                                game.HandyFunctionsObj.LoadGameNow()
                                game.FormRef = tempform
                                game.FormRef.Cursor = Cursors.Default
                                tempreturn.AddCommand(3, 4)
                                Return tempreturn
                            End If
                            CancelLostProduction()
                            If game.Data.RegimeObj(game.Data.Turn).MessCounter > fromsave Then
                                game.EditObj.PopupValue = 0
                                game.EditObj.FromMessage = fromsave + 1
                                tempreturn.AddCommand(5, 10)
                            Else
                                tempreturn.AddCommand(6, 0)
                            End If
                        Case Else
                            Return tempreturn
                    End Select
                    If tempreturn.Counter = -1 Then ViewMessage()
                    tempreturn.SetFlag(True)
                    Return tempreturn
                End If
            Next
            Return tempreturn
        End Function
    End Class
End Class
