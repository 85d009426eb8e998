''' <summary>
''' Screen 7, the event screen: the turn loop opens it when the start-of-turn routines gave the
''' human regime whose turn begins messages (RegimeClass.MessString and the rest, from
''' EditObj.FromMessage on). It shows them one at a time in a window in the middle of the screen:
''' the regime's name, the message's back picture (an event picture) as a banner, its front
''' picture (an event picture, or the officer of historical unit nr - 10000) beside the text, and
''' plays its sound through SoundMod. Next shows the next message; after the last, Continue goes on
''' to the play screen (screen 3).
''' </summary>
Public Class EventScreenClass
    Inherits ScreenClass

    Private WMain As Integer
    Private ButtonId As Integer
    ''' <summary>
    ''' Message of the turn regime now shown.
    ''' </summary>
    Private MessNr As Integer
    ''' <summary>
    ''' The first message shown, counted as message 1.
    ''' </summary>
    Private FirstNr As Integer

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND1, tformref)
        MessNr = Game.EditObj.FromMessage
        If MessNr < 0 Or MessNr > Game.Data.RegimeObj(Game.Data.Turn).MessCounter Then MessNr = Game.Data.RegimeObj(Game.Data.Turn).MessCounter
        FirstNr = MessNr
        ViewMessage()
    End Sub

    ''' <summary>
    ''' Puts up the window of message MessNr in place of the one shown, and plays its sound.
    ''' </summary>
    Private Sub ViewMessage()
        If WMain > 0 Then RemoveWindow(WMain)
        Dim w As New WindowClass(Game, 810, 610, -1, Game.BACKGROUND810, False, 0, True, "", True, Nothing, -1, -1, False)
        Dim txt As String = ""
        Dim ty As Integer = 60
        Dim tw As Integer = 730
        Dim g As Graphics = Graphics.FromImage(w.OwnBitmap)
        With Game.Data.RegimeObj(Game.Data.Turn)
            DrawMod.DrawTextColouredOutline(g, .Name, New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel), 40, 15, Color.White, False)
            If MessNr > -1 Then
                txt = .MessString(MessNr)
                DrawMod.DrawTextColoured(g, "Message " & Trim(Str(MessNr - FirstNr + 1)) & " of " & Trim(Str(.MessCounter - FirstNr + 1)), New Font("Arial", 15, FontStyle.Regular, GraphicsUnit.Pixel), 620, 22, Color.White)
                Dim pic As Integer = .MessBackPic(MessNr)
                If pic > -1 And pic <= Game.Data.EventPicCounter Then
                    DrawMod.DrawScaled(g, BitmapStore.GetBitmap(Game.Data.EventPicNr(pic), 0), 40, 60, 730, 200, True)
                    DrawMod.DrawRectangle(g, 40, 60, 730, 200, 120, 120, 120, 255, 1)
                    ty = 275
                End If
                pic = .MessFrontPic(MessNr)
                If pic >= 10000 And pic - 10000 <= Game.Data.HistoricalUnitCounter Then
                    DrawMod.DrawOfficer(g, pic - 10000, 580, ty, 190, 250)
                    tw = 510
                ElseIf pic > -1 And pic <= Game.Data.EventPicCounter Then
                    DrawMod.DrawScaled(g, BitmapStore.GetBitmap(Game.Data.EventPicNr(pic), 0), 580, ty, 190, 250, True)
                    DrawMod.DrawRectangle(g, 580, ty, 190, 250, 120, 120, 120, 255, 1)
                    tw = 510
                End If
                If Len(.MessWav(MessNr)) > 0 Then SoundMod.PlayEventBackground(Game.AppPath & "sound/" & .MessWav(MessNr), Game.EditObj)
            End If
            g.Dispose()
            Dim lines As Integer = (525 - ty) \ 19
            If Len(txt) > 0 Then w.AddSubPart(New TextAreaClass2(Game, tw, lines, New Font("Arial", 15, FontStyle.Regular, GraphicsUnit.Pixel), txt, 19, w.OwnBitmap, 40, ty), 40, ty, tw, lines * 19, 0)
            If MessNr < .MessCounter Then
                ButtonId = w.AddSubPart(New TextButtonPartClass("Next", 200, "The next message", w.OwnBitmap, 305, 540), 305, 540, 200, 35, 1)
            Else
                ButtonId = w.AddSubPart(New TextButtonPartClass("Continue", 200, "On to your turn", w.OwnBitmap, 305, 540), 305, 540, 200, 35, 1)
            End If
        End With
        WMain = AddWindow(w, CInt((Game.ScreenWidth - 810) / 2), CInt((Game.ScreenHeight - 610) / 2), 810, 610)
    End Sub

    ''' <summary>
    ''' The click goes to the window as usual; on its button it shows the next message, or after
    ''' the last one switches to the play screen (3).
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim sr As ScreenReturnClass = MyBase.HandleMouseClick(x, y, b)
        Dim nr As Integer = GetNr(WMain)
        Dim bnr As Integer = WindowList(nr).SubpartNr(ButtonId)
        Dim lx As Integer = x - WindowX(nr)
        Dim ly As Integer = y - WindowY(nr)
        With WindowList(nr)
            If lx > .SubPartX(bnr) And lx < .SubPartX(bnr) + .SubPartW(bnr) And ly > .SubPartY(bnr) And ly < .SubPartY(bnr) + .SubPartH(bnr) Then
                If MessNr < Game.Data.RegimeObj(Game.Data.Turn).MessCounter Then
                    MessNr = MessNr + 1
                    ViewMessage()
                    sr.flag = True
                Else
                    sr.NewScreen = 3
                End If
            End If
        End With
        Return sr
    End Function
End Class
