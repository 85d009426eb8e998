''' <summary>
''' The pop-up screen Form1 opens for screen 10, one 810x610 window in the middle of the screen.
''' EditObj.PopupValue picks the window: 1 is the hex pick of an action card
''' (MapSelectWindowClass); 0 shows the messages of the regime whose turn it is from
''' EditObj.FromMessage on; 2 and 3 show the card EditObj.HandCard, 4 the officer of the selected
''' unit and 6 the troops EditObj.SFSelected of the selected unit. The windows close the pop-up
''' with command 6; Form1 then calls EditObj.MyDelegate so the opener can refresh.
''' </summary>
Public Class MessagePopUpScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND1, tformref)
        Dim x As Integer = (Game.ScreenWidth - 810) / 2
        Dim y As Integer = (Game.ScreenHeight - 610) / 2
        If Game.EditObj.PopupValue = 1 Then
            AddWindow(New MapSelectWindowClass(Game), x, y, 810, 610)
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
                    If unr > -1 And game.EditObj.SFSelected > -1 And game.EditObj.SFSelected <= game.Data.UnitObj(unr).SFCount Then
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
End Class
