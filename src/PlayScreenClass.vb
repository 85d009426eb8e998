''' <summary>
''' Screen that arranges the play panels around the map and sends every input event to them. Each
''' input handler reads the command list a panel returns. Type 3 switches screen, 5 opens a popup, 6
''' closes it, 4 refreshes a panel, 1 removes a panel and 2 creates one. The panel handles are kept
''' in the fields below, so a command from any panel can reach any other panel.
''' </summary>
Public Class PlayScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' Handle of the main menu panel (PlayMainWindowClass). It sits along the right edge, 220
    ''' pixels wide and ScreenHeight - 245 tall, so it ends where the order bar begins.
    ''' </summary>
    Dim WLeft As Integer
    ''' <summary>
    ''' Handle of the large top panel. This is normally the map, but commands can swap it for the
    ''' big minimap or the production flap. The production flap is built at full screen width.
    ''' </summary>
    Dim WRight As Integer
    ''' <summary>
    ''' Handle of the lower panel, 200 pixels tall at the bottom. Production, units, transfer,
    ''' diplomacy and the other bottom panels all reuse this one handle, so only the most recently
    ''' added one is reachable through it.
    ''' </summary>
    Dim WDown As Integer
    ''' <summary>
    ''' Handle of the order bar, 23 pixels tall and full width, starting at ScreenHeight - 245, so
    ''' it ends where the 222 pixels tall bottom bar (PlayExtraWindowClass2) begins.
    ''' </summary>
    Dim WOrder As Integer
    ''' <summary>
    ''' Handle of the info bar, 20 pixels tall, directly under the map at ScreenHeight - 265.
    ''' </summary>
    Dim WUp As Integer
    ''' <summary>
    ''' Handle of the resource bar across the top 20 pixels. It is only set when RuleVar(808) is
    ''' nonzero or after a type 2, data 66 command, so it stays 0 otherwise.
    ''' </summary>
    Dim WRes As Integer

    ''' <summary>
    ''' Horizontal and vertical offsets that centre a 1024x768 area on the screen. At 1280x1024 they
    ''' are 128 and 128, and they go negative on screens smaller than 1024x768.
    ''' </summary>
    Dim OffSetX As Integer, OffSetY As Integer

    ''' <summary>
    ''' Builds the starting layout. Game.EditObj.CameFrom picks one of three lower panels and
    ''' layouts, and RuleVar(808) decides whether the map moves down 20 pixels to make room for a
    ''' resource bar. Each AddWindow result is stored as a handle, because RemoveWindow and GetNr
    ''' later take that value and not a list index.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND1, tformref)
        ' Right clicks are let through to the panels, and the AI thread flag is cleared while this
        ' screen is active.
        AllowRightMouse = True
        Game.AIThreadRunning = False
        ' The result of the division is converted to Integer. With an odd difference, such as a
        ' width of 1025, the half-pixel result is rounded by the language's conversion.
        OffSetX = (Game.ScreenWidth - 1024) / 2
        OffSetY = (Game.ScreenHeight - 768) / 2
        ' Arrival with CameFrom 25 rebuilds the production layout and reuses the temporary
        ' production lists kept in EditObj.
        If Game.EditObj.CameFrom = 25 Then
            ' If the currently selected hex has Location -1, the selection moves to the stored
            ' OrderX/OrderY, so the production panel opens on a hex that has a location.
            If Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(Game.SelectX, Game.SelectY).Location = -1 Then
                Game.SelectX = Game.EditObj.OrderX
                Game.SelectY = Game.EditObj.OrderY
            End If
            ' In this layout the production panel is 1000 pixels wide, not the 1024 used by every
            ' other lower panel.
            WDown = AddWindow(New ProdWindowClass(tgame, OwnBackground, OffSetX, Game.ScreenHeight - 200, tgame.EditObj.TempProdList1, tgame.EditObj.TempProdList2, tgame.EditObj.TempProdList3), OffSetX, Game.ScreenHeight - 200, 1000, 200)
            ' With ProdFlap set, the full-width production flap takes the map slot and no main
            ' menu panel is created. Without it, the normal map and main menu are built.
            If Game.EditObj.ProdFlap Then
                ' Layout example at 1280x1024 with RuleVar(808) = 0: the flap covers 0,0 to
                ' 1280x759. With a nonzero value, it starts at y=20 and is 20 pixels shorter,
                ' leaving the top strip for the resource bar.
                If Game.Data.RuleVar(808) = 0 Then
                    WRight = AddWindow(New ProdFlapWindowClass(tgame, 265, OwnBackground, 0, 0, -1, -1, -1), 0, 0, Game.ScreenWidth, Game.ScreenHeight - 265)
                Else
                    WRight = AddWindow(New ProdFlapWindowClass(tgame, 285, OwnBackground, 0, 0, -1, -1, -1), 0, 20, Game.ScreenWidth, Game.ScreenHeight - 285)
                End If
            Else
                ' The main menu is placed at x = ScreenWidth - 220, so the map beside it is
                ' ScreenWidth - 220 wide, for example 1060 at a width of 1280.
                WLeft = AddWindow(New PlayMainWindowClass(tgame, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 245)
                ' The map constructor receives 265 or 285 as its first number, matching the pixels
                ' it leaves free under itself, and 220 for the main menu width.
                If Game.Data.RuleVar(808) = 0 Then
                    WRight = AddWindow(New MapWindowClass(tgame, 265, 220, -2), 0, 0, Game.ScreenWidth - 220, Game.ScreenHeight - 265)
                Else
                    WRight = AddWindow(New MapWindowClass(tgame, 285, 220, -2), 0, 20, Game.ScreenWidth - 220, Game.ScreenHeight - 285)
                End If
            End If
            ' Both branches place the info bar at the same position. Only the nonzero branch adds
            ' the resource bar in the 20-pixel strip above the shifted map.
            If Game.Data.RuleVar(808) = 0 Then
                WUp = AddWindow(New InfoWindowClass(tgame), 0, Game.ScreenHeight - 265, Game.ScreenWidth - 220, 20)
            Else
                WUp = AddWindow(New InfoWindowClass(tgame), 0, Game.ScreenHeight - 265, Game.ScreenWidth - 220, 20)

                ' The resource bar spans the map's width, not the main menu column, so the
                ' top-right 220 pixels belong to the main menu panel.
                WRes = AddWindow(New ResourceWindowClass(tgame), 0, 0, Game.ScreenWidth - 220, 20)
            End If

            ' At 1024 pixels of height, the order bar spans y=779 to 802 and the lower panel
            ' starts at 824, leaving a gap between them.
            WOrder = AddWindow(New OrderWindowClass(tgame), 0, Game.ScreenHeight - 245, Game.ScreenWidth, 23)

            ' CameFrom is reset so that a later rebuild of this screen falls through to the
            ' default layout and doesn't reopen production.
            Game.EditObj.CameFrom = -1

        ElseIf Game.EditObj.CameFrom = 65 Then
            ' Arrival with CameFrom 65 opens the design panel at the bottom with two of the
            ' temporary lists. The rest of the layout matches the default branch.
            WDown = AddWindow(New SFDesignWindowClass(tgame, OwnBackground, OffSetX, Game.ScreenHeight - 200, tgame.EditObj.TempProdList1, tgame.EditObj.TempProdList2), OffSetX, Game.ScreenHeight - 200, 1000, 200)
            WLeft = AddWindow(New PlayMainWindowClass(tgame, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 245)

            If Game.Data.RuleVar(808) = 0 Then
                WRight = AddWindow(New MapWindowClass(tgame, 265, 220, -2), 0, 0, Game.ScreenWidth - 220, Game.ScreenHeight - 265)
                WUp = AddWindow(New InfoWindowClass(tgame), 0, Game.ScreenHeight - 265, Game.ScreenWidth - 220, 20)
            Else
                WRight = AddWindow(New MapWindowClass(tgame, 285, 220, -2), 0, 20, Game.ScreenWidth - 220, Game.ScreenHeight - 285)
                WUp = AddWindow(New InfoWindowClass(tgame), 0, Game.ScreenHeight - 265, Game.ScreenWidth - 220, 20)

                WRes = AddWindow(New ResourceWindowClass(tgame), 0, 0, Game.ScreenWidth - 220, 20)
            End If

            WOrder = AddWindow(New OrderWindowClass(tgame), 0, Game.ScreenHeight - 245, Game.ScreenWidth, 23)
            ' Resetting CameFrom here has the same purpose as in the production branch.
            Game.EditObj.CameFrom = -1
        Else
            ' Default arrival: the lower slot gets the PlayExtraWindowClass2 panel at the full
            ' screen width and 222 pixels, the size it draws for, and CameFrom is left unchanged.
            WDown = AddWindow(New PlayExtraWindowClass2(tgame, OwnBackground, 0, Game.ScreenHeight - 222), 0, Game.ScreenHeight - 222, Game.ScreenWidth, 222)
            WLeft = AddWindow(New PlayMainWindowClass(tgame, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 245)

            If Game.Data.RuleVar(808) = 0 Then
                WRight = AddWindow(New MapWindowClass(tgame, 265, 220, -2), 0, 0, Game.ScreenWidth - 220, Game.ScreenHeight - 265)
                WUp = AddWindow(New InfoWindowClass(tgame), 0, Game.ScreenHeight - 265, Game.ScreenWidth - 220, 20)
            Else
                WRight = AddWindow(New MapWindowClass(tgame, 285, 220, -2), 0, 20, Game.ScreenWidth - 220, Game.ScreenHeight - 285)
                WUp = AddWindow(New InfoWindowClass(tgame), 0, Game.ScreenHeight - 265, Game.ScreenWidth - 220, 20)
                WRes = AddWindow(New ResourceWindowClass(tgame), 0, 0, Game.ScreenWidth - 220, 20)
            End If
            WOrder = AddWindow(New OrderWindowClass(tgame), 0, Game.ScreenHeight - 245, Game.ScreenWidth, 23)
        End If
    End Sub


    ''' <summary>
    ''' Sends a click to the first panel whose rectangle strictly contains it, in list order, after
    ''' first checking the two title-bar buttons. The panel's command list is applied in order.
    ''' Screen changes and popups return at once, while refresh, remove and add commands are carried
    ''' out before the function returns the panel's redraw flag. Because the function returns after
    ''' that one panel, a click is never handled by two overlapping panels.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim WR As WindowReturnClass
        Dim iCounter As Integer, i2 As Integer
        'Now check if a window needs to be closed/removed/created or redrawn

        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            ' Minimize button region: y below 25 and x strictly between ScreenWidth - 52 and
            ' ScreenWidth - 28 (1228 to 1252 at a width of 1280). The click still goes on to the
            ' panels afterwards.
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If
        ' Quit button region, the 24 pixels to the right of minimize. If the player answers No,
        ' the click continues to the panels as usual.
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If MsgBox("Are you sure you want to exit your current game?", MsgBoxStyle.YesNo, "Decisive Campaigns: The Blitzkrieg From Warsaw To Paris") = MsgBoxResult.Yes Then
                ' Leaving the game replaces the game data with a fresh DataClass(25, 25) and
                ' reloads EditObj from editobj.txt in the application folder. It also clears the
                ' AI's last regime and asks for the initial menu, then switches to screen 1.
                Game.Data = New DataClass(25, 25)
                Game.EditObj = New EditClass(Game.AppPath + "editobj.txt")
                Game.NewAIObj.LastRegime = -1
                Game.EditObj.ShowInitialMenu = True
                sr.NewScreen = 1
                Return sr
            End If
        End If
        ' WindowCounter is the index of the last panel. At -1 there are no panels, and an empty
        ' result is returned with its flag left at the default.
        If WindowCounter > -1 Then
            For iCounter = 0 To WindowCounter
                ' The bounds are strict, so a click exactly on a panel's left or top edge, or on x
                ' + width, misses that panel. HandleMouseMove uses inclusive bounds instead.
                If x > WindowX(iCounter) And x < WindowX(iCounter) + WindowW(iCounter) Then
                    If y > WindowY(iCounter) And y < WindowY(iCounter) + WindowH(iCounter) Then
                        ' Coordinates are converted to the panel's own origin before it sees them.
                        ' For example, a click at 300,900 on a panel at 128,824 arrives as 172,76.
                        WR = WindowList(iCounter).HandleMouseClick(x - WindowX(iCounter), y - WindowY(iCounter), b)
                        ' The panel's flag overwrites its stored redraw flag here, unlike the
                        ' timer and key handlers, which only ever raise it.
                        WindowFlag(iCounter) = WR.Flag
                        ' The returned command list holds Counter + 1 entries. Each entry pairs a
                        ' CommandType with a CommandData value and is read strictly in order.
                        If WR.Counter > -1 Then
                            For i2 = 0 To WR.Counter
                                ' Type 3 hands the new screen number to the caller and abandons
                                ' any commands still left in the list.
                                If WR.CommandType(i2) = 3 Then
                                    sr.NewScreen = WR.CommandData(i2)
                                    Return sr
                                End If
                                ' Type 5 asks the caller to open the popup numbered in
                                ' CommandData. As with type 3, later commands are not applied.
                                If WR.CommandType(i2) = 5 Then
                                    sr.OpenPopUp = True
                                    sr.NewScreen = WR.CommandData(i2)
                                    Return sr
                                End If
                                ' Type 6 asks the caller to close the current popup and sets
                                ' NewScreen to 0.
                                If WR.CommandType(i2) = 6 Then
                                    sr.ClosePopUp = True
                                    sr.NewScreen = 0
                                    Return sr
                                End If
                                ' Type 4 refreshes one panel and marks it for redraw. CommandData
                                ' picks the target: 18 is the main menu; 12, 52 and 53 are the map
                                ' slot; 44 is the order bar; 29 is the info bar; 66 is the
                                ' resource bar; and 20, 25, 30, 35, 39, 40, 61 and 63 are the
                                ' lower slot.
                                If WR.CommandType(i2) = 4 Then
                                    If WR.CommandData(i2) = 18 Then
                                        WindowList(GetNr(WLeft)).DoRefresh()
                                        WindowFlag(GetNr(WLeft)) = True
                                    End If
                                    If WR.CommandData(i2) = 40 Then
                                        WindowList(GetNr(WDown)).DoRefresh()
                                        WindowFlag(GetNr(WDown)) = True
                                    End If
                                    If WR.CommandData(i2) = 20 Then
                                        WindowList(GetNr(WDown)).DoRefresh()
                                        WindowFlag(GetNr(WDown)) = True
                                    End If

                                    If WR.CommandData(i2) = 12 Then
                                        WindowList(GetNr(WRight)).DoRefresh()
                                        WindowFlag(GetNr(WRight)) = True
                                    End If
                                    If WR.CommandData(i2) = 53 Then
                                        WindowList(GetNr(WRight)).DoRefresh()
                                        WindowFlag(GetNr(WRight)) = True
                                    End If
                                    If WR.CommandData(i2) = 52 Then
                                        WindowList(GetNr(WRight)).DoRefresh()
                                        WindowFlag(GetNr(WRight)) = True
                                    End If
                                    If WR.CommandData(i2) = 44 Then
                                        WindowList(GetNr(WOrder)).DoRefresh()
                                        WindowFlag(GetNr(WOrder)) = True
                                    End If
                                    If WR.CommandData(i2) = 39 Then
                                        WindowList(GetNr(WDown)).DoRefresh()
                                        WindowFlag(GetNr(WDown)) = True
                                    End If

                                    If WR.CommandData(i2) = 29 Then
                                        WindowList(GetNr(WUp)).DoRefresh()
                                        WindowFlag(GetNr(WUp)) = True
                                    End If
                                    If WR.CommandData(i2) = 66 Then
                                        WindowList(GetNr(WRes)).DoRefresh()
                                        WindowFlag(GetNr(WRes)) = True
                                    End If
                                    If WR.CommandData(i2) = 25 Then
                                        WindowList(GetNr(WDown)).DoRefresh()
                                        WindowFlag(GetNr(WDown)) = True
                                    End If
                                    If WR.CommandData(i2) = 30 Then
                                        WindowList(GetNr(WDown)).DoRefresh()
                                        WindowFlag(GetNr(WDown)) = True
                                    End If
                                    If WR.CommandData(i2) = 35 Then
                                        WindowList(GetNr(WDown)).DoRefresh()
                                        WindowFlag(GetNr(WDown)) = True
                                    End If
                                    If WR.CommandData(i2) = 61 Then
                                        WindowList(GetNr(WDown)).DoRefresh()
                                        WindowFlag(GetNr(WDown)) = True
                                    End If
                                    If WR.CommandData(i2) = 63 Then
                                        WindowList(GetNr(WDown)).DoRefresh()
                                        WindowFlag(GetNr(WDown)) = True
                                    End If
                                End If
                                ' Type 1 removes a panel by its stored handle: 3 the map slot, 8
                                ' or 66 the resource bar, 2 the main menu, 5 the lower slot. The
                                ' field keeps its old value afterwards.
                                If WR.CommandType(i2) = 1 Then
                                    If WR.CommandData(i2) = 3 Then
                                        RemoveWindow(WRight)
                                    End If
                                    ' Because commands run in list order, a panel that sends
                                    ' remove 5 and then add 48 replaces the current lower panel
                                    ' with the build panel in one click.
                                    If WR.CommandData(i2) = 8 Or WR.CommandData(i2) = 66 Then
                                        RemoveWindow(WRes)
                                    End If

                                    If WR.CommandData(i2) = 2 Then
                                        RemoveWindow(WLeft)
                                    End If
                                    If WR.CommandData(i2) = 5 Then
                                        RemoveWindow(WDown)
                                    End If

                                End If
                                ' Type 2 creates a panel and overwrites the matching handle. If
                                ' the old panel in that slot wasn't removed first, the field no
                                ' longer points to it and later refresh or remove commands reach
                                ' only the new one.
                                If WR.CommandType(i2) = 2 Then
                                    If WR.CommandData(i2) = 18 Then
                                        WLeft = AddWindow(New PlayMainWindowClass(Game, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 245)
                                    End If
                                    If WR.CommandData(i2) = 12 Then
                                        If Game.Data.RuleVar(808) = 0 Then
                                            WRight = AddWindow(New MapWindowClass(Game, 265, 220, -2), 0, 0, Game.ScreenWidth - 220, Game.ScreenHeight - 265)
                                        Else
                                            WRight = AddWindow(New MapWindowClass(Game, 285, 220, -2), 0, 20, Game.ScreenWidth - 220, Game.ScreenHeight - 285)
                                        End If
                                    End If
                                    If WR.CommandData(i2) = 53 Then
                                        ' The big minimap always starts at 0,0 and spans the full
                                        ' width, whatever RuleVar(808) is set to, so it also
                                        ' covers the resource bar strip and the main menu column.
                                        WRight = AddWindow(New BigMiniMapWindowClass(Game, 265, 0), 0, 0, Game.ScreenWidth, Game.ScreenHeight - 265)
                                    End If
                                    If WR.CommandData(i2) = 52 Then
                                        If Game.Data.RuleVar(808) = 0 Then
                                            WRight = AddWindow(New ProdFlapWindowClass(TGame, 265, OwnBackground, 0, 0, -1, -1, -1), 0, 0, Game.ScreenWidth, Game.ScreenHeight - 265)
                                        Else
                                            WRight = AddWindow(New ProdFlapWindowClass(TGame, 285, OwnBackground, 0, 0, -1, -1, -1), 0, 20, Game.ScreenWidth, Game.ScreenHeight - 285)
                                        End If
                                    End If
                                    If WR.CommandData(i2) = 66 Then
                                        WRes = AddWindow(New ResourceWindowClass(TGame), 0, 0, Game.ScreenWidth - 220, 20)
                                    End If
                                    If WR.CommandData(i2) = 25 Then
                                        ' Opened this way, the production panel gets -1 for all
                                        ' three lists and is 1024 wide, unlike the 1000-wide
                                        ' version the constructor builds from the temporary lists.
                                        WDown = AddWindow(New ProdWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200, -1, -1, -1), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    End If
                                    If WR.CommandData(i2) = 48 Then
                                        WDown = AddWindow(New BuildWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    End If

                                    If WR.CommandData(i2) = 28 Then
                                        WDown = AddWindow(New NewUnitWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    End If
                                    If WR.CommandData(i2) = 59 Then
                                        WDown = AddWindow(New NewUnit2WindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    End If
                                    If WR.CommandData(i2) = 30 Then
                                        WDown = AddWindow(New TransferWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    End If
                                    If WR.CommandData(i2) = 61 Then
                                        WDown = AddWindow(New OfficerPoolWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    End If
                                    If WR.CommandData(i2) = 63 Then
                                        WDown = AddWindow(New ChangeModelWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    End If
                                    If WR.CommandData(i2) = 51 Then
                                        WDown = AddWindow(New AirSupplyWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    End If
                                    If WR.CommandData(i2) = 35 Then
                                        WDown = AddWindow(New StrategicWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    End If

                                    If WR.CommandData(i2) = 20 Then
                                        WDown = AddWindow(New PlayExtraWindowClass2(Game, OwnBackground, 0, Game.ScreenHeight - 222), 0, Game.ScreenHeight - 222, Game.ScreenWidth, 222)
                                    End If
                                    If WR.CommandData(i2) = 45 Then
                                        WDown = AddWindow(New PrefsWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    End If
                                    If WR.CommandData(i2) = 38 Then
                                        ' The research panel is the only lower-slot panel sized
                                        ' 1024x768 at OffSetX, OffSetY, so it covers the centred
                                        ' area and not just the bottom strip.
                                        WDown = AddWindow(New PlayResearchWindowClass(Game), OffSetX, OffSetY, 1024, 768)
                                    End If
                                    If WR.CommandData(i2) = 65 Then
                                        WDown = AddWindow(New SFDesignWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200, -1, -1), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    End If
                                    If WR.CommandData(i2) = 39 Then
                                        WDown = AddWindow(New DipWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    End If
                                End If

                            Next i2
                        End If
                        ' Reaching this line means every command in the list was applied without a
                        ' screen change. The caller then redraws only if the clicked panel asked
                        ' for it.
                        sr.flag = WR.Flag
                        Return sr
                    End If
                End If
            Next iCounter
            ' The point was inside no panel, so no redraw is requested.
            sr.flag = False
            Return sr
        End If
        Return sr
    End Function
    ''' <summary>
    ''' Tracks hover over the title-bar buttons and passes pointer moves to the first panel
    ''' containing the pointer. It also manages a single overlay owner, so only one panel shows an
    ''' overlay at a time. The result's flag is true when a button's hover state changed, when an
    ''' overlay was cleared or when the panel asked for a redraw.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass

        Dim sr As New ScreenReturnClass
        Dim WR As WindowReturnClass
        Dim iCounter As Integer, i2 As Integer


        ' doMinimize flips only when the pointer crosses into or out of the button, so a redraw is
        ' requested once per change and not on every move.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            If doMinimize = False Then
                doMinimize = True
                sr.flag = True
            End If
        Else
            If doMinimize = True Then
                doMinimize = False
                sr.flag = True
            End If
        End If
        ' The same change-only rule applies to doQuit for the quit button region.
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If doQuit = False Then
                doQuit = True
                sr.flag = True
            End If
        Else
            If doQuit = True Then
                doQuit = False
                sr.flag = True
            End If
        End If


        ' Unlike clicks, moves use inclusive bounds, so a pointer exactly on x + width still
        ' counts as inside.
        If WindowCounter > -1 Then
            For iCounter = 0 To WindowCounter
                ' Panels are tested in list order, and the first that contains the pointer gets
                ' the move.
                If x >= WindowX(iCounter) And x <= WindowX(iCounter) + WindowW(iCounter) Then
                    If y >= WindowY(iCounter) And y <= WindowY(iCounter) + WindowH(iCounter) Then
                        WR = WindowList(iCounter).HandleMouseMove(x - WindowX(iCounter), y - WindowY(iCounter))
                        WindowFlag(iCounter) = WR.Flag
                        ' LastOverlayWindow holds the WindowID of the panel that last reported an
                        ' overlay. It is cleared when a different panel is entered, and it is
                        ' replaced when the entered panel reports a new overlay.
                        If WR.Overlay Or LastOverlayWindow > 0 Then
                            If LastOverlayWindow > 0 And LastOverlayWindow <> WindowID(iCounter) Then
                                ClearOverlaySpecificWindow(LastOverlayWindow)
                            End If
                            If WR.Overlay Then
                                LastOverlayWindow = WindowID(iCounter)
                            End If
                        End If
                        ' Only one command is honoured on a move: type 4 with data 29 refreshes
                        ' the info bar and returns at once with a redraw requested. All other
                        ' commands are ignored here.
                        If WR.Counter > -1 Then
                            For i2 = 0 To WR.Counter
                                If WR.CommandType(i2) = 4 Then
                                    If WR.CommandData(i2) = 29 Then
                                        WindowList(GetNr(WUp)).DoRefresh()
                                        WindowFlag(GetNr(WUp)) = True

                                        sr.flag = True
                                        Return sr
                                    End If
                                End If
                            Next i2
                        End If
                        ' A redraw already requested by a button hover change is kept, even if the
                        ' panel itself reports no change.
                        If sr.flag = False Then
                            sr.flag = WR.Flag
                        End If
                        Return sr
                    End If
                End If

            Next iCounter
            ' The pointer is over no panel, so any remaining overlay is cleared and the screen is
            ' redrawn. LastOverlayWindow is not reset here.
            If LastOverlayWindow > 0 Then
                ClearOverlaySpecificWindow(LastOverlayWindow)
                sr.flag = True
            End If
            Return sr
        End If
        Return sr
    End Function
    ''' <summary>
    ''' Gives every panel a timer tick, from the last in the list to the first, and applies the
    ''' commands of any panel that reports a change. Commands are read only when that panel's flag
    ''' is set. Unlike clicks, the loop carries on through all panels after a refresh, remove or
    ''' add, and stops early only for a screen change or popup.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim WR As WindowReturnClass
        Dim iCounter As Integer, i2 As Integer
        Dim sr As New ScreenReturnClass
        If WindowCounter > -1 Then
            ' The countdown visits every panel even after panels are added or removed in earlier
            ' iterations.
            For iCounter = WindowCounter To 0 Step -1
                WR = WindowList(iCounter).handleTimer()
                ' A tick can raise a panel's redraw flag but never clears one already set by
                ' another handler, so a pending redraw survives a quiet tick.
                If WindowFlag(iCounter) = False And WR.Flag Then
                    WindowFlag(iCounter) = WR.Flag
                End If
                ' A panel that reports no change has its command list skipped entirely, so any
                ' commands it queued on this tick are not applied.
                If WR.Flag Then
                    If WR.Counter > -1 Then
                        For i2 = 0 To WR.Counter
                            If WR.CommandType(i2) = 3 Then
                                sr.NewScreen = WR.CommandData(i2)
                                Return sr
                            End If
                            If WR.CommandType(i2) = 5 Then
                                sr.OpenPopUp = True
                                sr.NewScreen = WR.CommandData(i2)
                                Return sr
                            End If
                            If WR.CommandType(i2) = 6 Then
                                sr.ClosePopUp = True
                                sr.NewScreen = 0
                                Return sr
                            End If
                            ' The timer path honours only three refreshes: 20 for the lower slot,
                            ' 18 for the main menu and 12 for the map slot.
                            If WR.CommandType(i2) = 4 Then

                                If WR.CommandData(i2) = 20 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                    sr.flag = True

                                End If
                                If WR.CommandData(i2) = 18 Then
                                    WindowList(GetNr(WLeft)).DoRefresh()
                                    WindowFlag(GetNr(WLeft)) = True
                                    sr.flag = True

                                End If
                                If WR.CommandData(i2) = 12 Then
                                    WindowList(GetNr(WRight)).DoRefresh()
                                    WindowFlag(GetNr(WRight)) = True
                                    sr.flag = True

                                End If
                            End If
                            ' Removals on a tick cover the map slot (3), the main menu (2) and the
                            ' lower slot (5), each of which forces a screen redraw.
                            If WR.CommandType(i2) = 1 Then
                                If WR.CommandData(i2) = 3 Then
                                    RemoveWindow(WRight)
                                    sr.flag = True
                                End If
                                If WR.CommandData(i2) = 2 Then
                                    RemoveWindow(WLeft)
                                    sr.flag = True
                                End If
                                If WR.CommandData(i2) = 5 Then
                                    RemoveWindow(WDown)
                                    sr.flag = True
                                End If
                            End If
                            ' The only panel a tick can create is the strategic panel in the lower
                            ' slot (data 35).
                            If WR.CommandType(i2) = 2 Then
                                If WR.CommandData(i2) = 35 Then
                                    WDown = AddWindow(New StrategicWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    sr.flag = True
                                    ' Setting the panel's flag here makes sure the screen-level
                                    ' flag below is raised for this tick.
                                    WR.Flag = True
                                End If
                            End If

                        Next i2
                    End If
                    ' The screen's flag is only ever raised inside the loop, so one changed panel
                    ' is enough for the screen to redraw.
                    If WR.Flag Then
                        sr.flag = WR.Flag
                    End If
                End If
            Next iCounter
            Return sr
        End If
        Return sr
    End Function
    ''' <summary>
    ''' Offers a key to every panel from the last in the list to the first, and applies each panel's
    ''' command list as it goes. The command handling mirrors HandleMouseClick, except for the
    ''' resource bar removal, which only reacts to data 8. A screen change or popup ends the loop;
    ''' otherwise every panel sees the key.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass

        Dim WR As New WindowReturnClass
        Dim iCounter As Integer
        Dim i2 As Integer
        Dim sr As New ScreenReturnClass
        If WindowCounter > -1 Then
            ' Every panel receives the key in turn, not just the first one that reacts to it.
            For iCounter = WindowCounter To 0 Step -1
                WR = WindowList(iCounter).HandleKeyPress(nr)
                ' As in HandleTimer, the key result can only raise a panel's stored redraw flag.
                If WindowFlag(iCounter) = False Then
                    WindowFlag(iCounter) = WR.Flag
                End If
                ' Commands are applied whatever WR.Flag says, unlike the timer, where a panel must
                ' report a change first.
                If WR.Counter > -1 Then
                    For i2 = 0 To WR.Counter
                        If WR.CommandType(i2) = 3 Then
                            sr.NewScreen = WR.CommandData(i2)
                            Return sr
                        End If
                        If WR.CommandType(i2) = 5 Then
                            sr.OpenPopUp = True
                            sr.NewScreen = WR.CommandData(i2)
                            Return sr
                        End If
                        If WR.CommandType(i2) = 6 Then
                            sr.ClosePopUp = True
                            sr.NewScreen = 0
                            Return sr
                        End If
                        ' Type 4 uses the same CommandData-to-panel mapping as the click handler.
                        If WR.CommandType(i2) = 4 Then
                            If WR.CommandData(i2) = 18 Then
                                WindowList(GetNr(WLeft)).DoRefresh()
                                WindowFlag(GetNr(WLeft)) = True
                            End If
                            If WR.CommandData(i2) = 40 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If WR.CommandData(i2) = 20 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If

                            If WR.CommandData(i2) = 12 Then
                                WindowList(GetNr(WRight)).DoRefresh()
                                WindowFlag(GetNr(WRight)) = True
                            End If
                            If WR.CommandData(i2) = 53 Then
                                WindowList(GetNr(WRight)).DoRefresh()
                                WindowFlag(GetNr(WRight)) = True
                            End If
                            If WR.CommandData(i2) = 52 Then
                                WindowList(GetNr(WRight)).DoRefresh()
                                WindowFlag(GetNr(WRight)) = True
                            End If
                            If WR.CommandData(i2) = 44 Then
                                WindowList(GetNr(WOrder)).DoRefresh()
                                WindowFlag(GetNr(WOrder)) = True
                            End If
                            If WR.CommandData(i2) = 39 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If

                            If WR.CommandData(i2) = 29 Then
                                WindowList(GetNr(WUp)).DoRefresh()
                                WindowFlag(GetNr(WUp)) = True
                            End If
                            If WR.CommandData(i2) = 66 Then
                                WindowList(GetNr(WRes)).DoRefresh()
                                WindowFlag(GetNr(WRes)) = True
                            End If
                            If WR.CommandData(i2) = 25 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If WR.CommandData(i2) = 30 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If WR.CommandData(i2) = 35 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If WR.CommandData(i2) = 61 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If WR.CommandData(i2) = 63 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                        End If
                        ' Type 1 removes by handle: 3 the map slot, 8 the resource bar, 2 the main
                        ' menu, 5 the lower slot.
                        If WR.CommandType(i2) = 1 Then
                            If WR.CommandData(i2) = 3 Then
                                RemoveWindow(WRight)
                            End If
                            If WR.CommandData(i2) = 8 Then
                                RemoveWindow(WRes)
                            End If

                            If WR.CommandData(i2) = 2 Then
                                RemoveWindow(WLeft)
                            End If
                            If WR.CommandData(i2) = 5 Then
                                RemoveWindow(WDown)
                            End If

                        End If
                        ' Type 2 creates panels with the same codes and geometry as the click
                        ' handler and overwrites the matching handle in the same way.
                        If WR.CommandType(i2) = 2 Then
                            If WR.CommandData(i2) = 18 Then
                                WLeft = AddWindow(New PlayMainWindowClass(Game, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 245)
                            End If
                            If WR.CommandData(i2) = 12 Then
                                If Game.Data.RuleVar(808) = 0 Then
                                    WRight = AddWindow(New MapWindowClass(Game, 265, 220, -2), 0, 0, Game.ScreenWidth - 220, Game.ScreenHeight - 265)
                                Else
                                    WRight = AddWindow(New MapWindowClass(Game, 285, 220, -2), 0, 20, Game.ScreenWidth - 220, Game.ScreenHeight - 285)
                                End If
                            End If
                            If WR.CommandData(i2) = 53 Then
                                WRight = AddWindow(New BigMiniMapWindowClass(Game, 265, 0), 0, 0, Game.ScreenWidth, Game.ScreenHeight - 265)
                            End If
                            If WR.CommandData(i2) = 52 Then
                                If Game.Data.RuleVar(808) = 0 Then
                                    ' On this path the production flap is built with Nothing as
                                    ' its background and -1 for every following argument, while
                                    ' keeping the same positions and sizes as the click path.
                                    WRight = AddWindow(New ProdFlapWindowClass(TGame, 265, Nothing, -1, -1, -1, -1, -1), 0, 0, Game.ScreenWidth, Game.ScreenHeight - 265)
                                Else
                                    WRight = AddWindow(New ProdFlapWindowClass(TGame, 285, Nothing, -1, -1, -1, -1, -1), 0, 20, Game.ScreenWidth, Game.ScreenHeight - 285)
                                End If
                            End If
                            If WR.CommandData(i2) = 66 Then
                                WRes = AddWindow(New ResourceWindowClass(TGame), 0, 0, Game.ScreenWidth - 220, 20)
                            End If
                            If WR.CommandData(i2) = 25 Then
                                WDown = AddWindow(New ProdWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200, -1, -1, -1), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If WR.CommandData(i2) = 48 Then
                                WDown = AddWindow(New BuildWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If

                            If WR.CommandData(i2) = 28 Then
                                WDown = AddWindow(New NewUnitWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If WR.CommandData(i2) = 59 Then
                                WDown = AddWindow(New NewUnit2WindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If WR.CommandData(i2) = 30 Then
                                WDown = AddWindow(New TransferWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If WR.CommandData(i2) = 61 Then
                                WDown = AddWindow(New OfficerPoolWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If WR.CommandData(i2) = 63 Then
                                WDown = AddWindow(New ChangeModelWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If WR.CommandData(i2) = 51 Then
                                WDown = AddWindow(New AirSupplyWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If WR.CommandData(i2) = 35 Then
                                WDown = AddWindow(New StrategicWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If

                            If WR.CommandData(i2) = 20 Then
                                WDown = AddWindow(New PlayExtraWindowClass2(Game, OwnBackground, 0, Game.ScreenHeight - 222), 0, Game.ScreenHeight - 222, Game.ScreenWidth, 222)
                            End If
                            If WR.CommandData(i2) = 45 Then
                                WDown = AddWindow(New PrefsWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If WR.CommandData(i2) = 38 Then
                                WDown = AddWindow(New PlayResearchWindowClass(Game), OffSetX, OffSetY, 1024, 768)
                            End If
                            If WR.CommandData(i2) = 65 Then
                                WDown = AddWindow(New SFDesignWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200, -1, -1), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If WR.CommandData(i2) = 39 Then
                                WDown = AddWindow(New DipWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                        End If

                    Next i2
                End If
            Next iCounter
            ' Once at least one panel exists, a key press always requests a full redraw, even if
            ' no panel reacted.
            sr.flag = True
            Return sr
        End If
        Return sr
    End Function
End Class
