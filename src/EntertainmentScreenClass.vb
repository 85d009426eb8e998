Option Strict Off
Option Explicit On

Public Class EntertainmentScreenClass

    Inherits ScreenClass
    Dim wtop As Integer
    Dim wdown As Integer
    Dim offsetx As Integer
    Public Sub New(ByRef tGame As GameClass)

        MyBase.New(tGame, -1, Nothing)
        Dim lx As Integer
        ' Centres the 1024-pixel-wide history panel horizontally; for a 1280-wide screen this
        ' gives (1280 - 1024) / 2 = 128.
        lx = (Game.ScreenWidth - 1024) / 2
        offsetx = lx
        ' The history panel is the bottom 265 pixels at the centred offset; for a 768-high screen
        ' its top edge is at 503.
        wtop = AddWindow(New HistoryWindowClass(tGame, OwnBackground, offsetx, Game.ScreenHeight - 200), offsetx, Game.ScreenHeight - 265, 1024, 265)
        ' The map spans the full width and the height left above the history panel. wdown is the
        ' handle that GetNr later turns into a WindowList index for refreshing this window.
        wdown = AddWindow(New MapWindowClass(tGame, 265, 0, -2), 0, 0, Game.ScreenWidth, Game.ScreenHeight - 265)
    End Sub
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim iacounter As WindowReturnClass
        Dim i As Integer, j As Integer
        Dim returnobject As ScreenReturnClass = New ScreenReturnClass

        ' The comparisons are strict, so on a 1280-wide screen the minimize area is x 1229 to 1251
        ' and the exit area is x 1253 to 1275, both with y below 25. A click at x = 1252 hits
        ' neither.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = Windows.Forms.FormWindowState.Minimized
        End If
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            ' Answering No does not return, so the same click then goes on to whichever window
            ' contains it.
            If MsgBox("Are you sure you want to exit your current game?", MsgBoxStyle.YesNo, "Decisive Campaigns: The Blitzkrieg From Warsaw To Paris") = MsgBoxResult.Yes Then
                ' Replaces the game data and edit state, clears the AI's last regime and asks for
                ' the initial menu before switching to screen 1.
                Game.Data = New DataClass(25, 25)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.NewAIObj.LastRegime = -1
                Game.EditObj.ShowInitialMenu = True
                returnobject.NewScreen = 1
                Return returnobject
            End If
        End If
        ' The click goes only to the first window, by index, whose bounds strictly contain it, and
        ' it arrives in that window's local coordinates.
        If WindowCounter > -1 Then
            For i = 0 To WindowCounter
                If x > WindowX(i) And x < WindowX(i) + WindowW(i) Then
                    If y > WindowY(i) And y < WindowY(i) + WindowH(i) Then


                        iacounter = WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
                        WindowFlag(i) = iacounter.Flag
                        If iacounter.Counter > -1 Then
                            For j = 0 To iacounter.Counter
                                ' A type 3 command switches screens at once, so later commands and
                                ' the window's flag are not copied into the result.
                                If iacounter.CommandType(j) = 3 Then
                                    returnobject.NewScreen = iacounter.CommandData(j)
                                    Return returnobject
                                End If
                                If iacounter.CommandType(j) = 4 Then
                                    ' Type 4 with data 12 refreshes the map window and marks it
                                    ' for redraw, whichever window sent the command.
                                    If iacounter.CommandData(j) = 12 Then
                                        WindowList(GetNr(wdown)).DoRefresh()
                                        WindowFlag(GetNr(wdown)) = True
                                    End If
                                End If

                            Next
                        End If
                        returnobject.flag = iacounter.Flag
                        Return returnobject
                    End If

                End If

            Next
            ' A click outside every window reports no redraw.
            returnobject.flag = False
            Return returnobject
        Else
            Return returnobject
        End If

    End Function
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim iacounter As WindowReturnClass = New WindowReturnClass
        Dim returnobject As ScreenReturnClass = New ScreenReturnClass
        Dim i As Integer, j As Integer

        If WindowCounter > -1 Then
            ' Every window receives the key, from the highest index down, and only a type 3
            ' command stops the loop early. Type 4 commands are ignored here.
            For i = (WindowCounter) To 0 Step -1
                iacounter = WindowList(i).HandleKeyPress(nr)
                ' A key press can raise a window's redraw flag but never clears one already set.
                If Not WindowFlag(i) Then WindowFlag(i) = iacounter.Flag
                If iacounter.Counter > -1 Then
                    If iacounter.Counter > -1 Then
                        For j = 0 To iacounter.Counter
                            If iacounter.CommandType(j) = 3 Then
                                returnobject.NewScreen = iacounter.CommandData(j)
                                Return returnobject
                            End If
                        Next
                    End If
                End If
            Next
            ' After all windows have handled the key, a redraw is always requested.
            returnobject.flag = True
            Return returnobject
        Else

            Return returnobject
        End If
    End Function
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim iacounter As WindowReturnClass
        Dim mapRedraw As Boolean = False
        Dim returnobject As ScreenReturnClass = New ScreenReturnClass
        Dim i As Integer, j As Integer

        If WindowCounter > -1 Then
            For i = 0 To WindowCounter
                iacounter = WindowList(i).handleTimer
                ' Each tick overwrites every window's flag (a map refresh requested this tick is
                ' restored after the loop), and commands are read only from windows that report a
                ' change.
                WindowFlag(i) = iacounter.Flag
                If iacounter.Flag Then
                    If iacounter.Counter > -1 Then
                        For j = 0 To iacounter.Counter
                            If iacounter.CommandType(j) = 3 Then
                                returnobject.NewScreen = iacounter.CommandData(j)
                                Return returnobject
                            End If
                            If iacounter.CommandType(j) = 4 Then
                                If iacounter.CommandData(j) = 12 Then
                                    WindowList(GetNr(wdown)).DoRefresh()
                                    WindowFlag(GetNr(wdown)) = True
                                    mapRedraw = True
                                End If
                            End If
                        Next
                    End If
                End If
                ' The result's flag is only ever set to True here, so one changed window is enough
                ' for the screen to report a change.
                If iacounter.Flag Then returnobject.flag = iacounter.Flag
            Next
            If mapRedraw Then WindowFlag(GetNr(wdown)) = True
            Return returnobject
        Else
            Return returnobject
        End If
    End Function
End Class
