''' <summary>
''' Base of every screen Form1 shows. A screen holds a list of windows placed on a background of
''' Game.ScreenWidth by Game.ScreenHeight, hands input to them (coordinates made local to the
''' window) and paints them, in list order, into one bitmap that Form1 copies to the form.
''' </summary>
Public Class ScreenClass
    Public Game As GameClass
    Public FormRef As Form1
    ''' <summary>
    ''' The composed screen image that Paint returns.
    ''' </summary>
    Public OwnBitmap As Bitmap
    ''' <summary>
    ''' The screen background under all windows; windows may copy their part of it.
    ''' </summary>
    Public OwnBackground As Bitmap

    ''' <summary>
    ''' Windows: the window, its place and size on the screen, the id AddWindow returned and
    ''' WindowFlag True while it has changed. WindowCounter is the highest used index, -1 for none.
    ''' </summary>
    Public WindowList() As WindowClass
    Public WindowX() As Integer
    Public WindowY() As Integer
    Public WindowW() As Integer
    Public WindowH() As Integer
    Public WindowID() As Integer
    Public WindowFlag() As Boolean
    Public WindowCounter As Integer = -1
    ''' <summary>
    ''' Last id handed out by AddWindow; ids start at 1 so 0 can mean "no window".
    ''' </summary>
    Public WindowIDCounter As Integer

    ''' <summary>
    ''' Form1 passes right clicks on only when this is True.
    ''' </summary>
    Public AllowRightMouse As Boolean
    ''' <summary>
    ''' Id of the window that last drew a mouse-over highlight, 0 for none.
    ''' </summary>
    Public LastOverlayWindow As Integer
    ''' <summary>
    ''' True while the pointer is on the minimize or the quit button in the top-right corner;
    ''' Paint then draws that button highlighted.
    ''' </summary>
    Public doMinimize As Boolean
    Public doQuit As Boolean

    ''' <summary>
    ''' Makes the background from sprite tbackground (tiled; -1 leaves it black).
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tbackground As Integer, ByVal tformref As Form1)
        Game = tgame
        FormRef = tformref
        ReDim WindowList(0), WindowX(0), WindowY(0), WindowW(0), WindowH(0), WindowID(0), WindowFlag(0)
        OwnBackground = New Bitmap(Game.ScreenWidth, Game.ScreenHeight, Imaging.PixelFormat.Format32bppPArgb)
        OwnBackground.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Dim g As Graphics = Graphics.FromImage(OwnBackground)
        g.Clear(Color.Black)
        If tbackground > -1 Then
            Dim bm As Bitmap = BitmapStore.GetBitmap(tbackground, 0)
            For tx As Integer = 0 To Game.ScreenWidth - 1 Step bm.Width
                For ty As Integer = 0 To Game.ScreenHeight - 1 Step bm.Height
                    DrawMod.DrawSimple(g, bm, tx, ty)
                Next
            Next
        End If
        g.Dispose()
        OwnBitmap = New Bitmap(Game.ScreenWidth, Game.ScreenHeight, Imaging.PixelFormat.Format32bppPArgb)
        OwnBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
    End Sub

    ''' <summary>
    ''' Places twindow at x,y with a w by h area and returns its id (not its list index; GetNr
    ''' turns the id into the index).
    ''' </summary>
    Public Function AddWindow(ByVal twindow As WindowClass, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Integer
        WindowCounter = WindowCounter + 1
        WindowIDCounter = WindowIDCounter + 1
        ReDim Preserve WindowList(WindowCounter)
        ReDim Preserve WindowX(WindowCounter)
        ReDim Preserve WindowY(WindowCounter)
        ReDim Preserve WindowW(WindowCounter)
        ReDim Preserve WindowH(WindowCounter)
        ReDim Preserve WindowID(WindowCounter)
        ReDim Preserve WindowFlag(WindowCounter)
        WindowList(WindowCounter) = twindow
        WindowX(WindowCounter) = x
        WindowY(WindowCounter) = y
        WindowW(WindowCounter) = w
        WindowH(WindowCounter) = h
        WindowID(WindowCounter) = WindowIDCounter
        WindowFlag(WindowCounter) = True
        Return WindowIDCounter
    End Function

    ''' <summary>
    ''' Drops the window with this id and frees it; an unknown id does nothing.
    ''' </summary>
    Public Sub RemoveWindow(ByVal tid As Integer)
        Dim nr As Integer = GetNr(tid)
        If nr = -1 Then Exit Sub
        If LastOverlayWindow = tid Then LastOverlayWindow = 0
        WindowList(nr).Dispose()
        For i As Integer = nr To WindowCounter - 1
            WindowList(i) = WindowList(i + 1)
            WindowX(i) = WindowX(i + 1)
            WindowY(i) = WindowY(i + 1)
            WindowW(i) = WindowW(i + 1)
            WindowH(i) = WindowH(i + 1)
            WindowID(i) = WindowID(i + 1)
            WindowFlag(i) = WindowFlag(i + 1)
        Next
        WindowCounter = WindowCounter - 1
        If WindowCounter > -1 Then
            ReDim Preserve WindowList(WindowCounter)
            ReDim Preserve WindowX(WindowCounter)
            ReDim Preserve WindowY(WindowCounter)
            ReDim Preserve WindowW(WindowCounter)
            ReDim Preserve WindowH(WindowCounter)
            ReDim Preserve WindowID(WindowCounter)
            ReDim Preserve WindowFlag(WindowCounter)
        End If
    End Sub

    ''' <summary>
    ''' List index of the window with this id, -1 when there is none.
    ''' </summary>
    Public Function GetNr(ByVal tid As Integer) As Integer
        For i As Integer = 0 To WindowCounter
            If WindowID(i) = tid Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Has the window with this id drop its mouse-over highlight and marks it changed.
    ''' </summary>
    Public Sub ClearOverlaySpecificWindow(ByVal tid As Integer)
        Dim nr As Integer = GetNr(tid)
        If nr > -1 Then
            WindowList(nr).ClearOverlay()
            WindowFlag(nr) = True
        End If
        LastOverlayWindow = 0
    End Sub

    ''' <summary>
    ''' Marks every window changed.
    ''' </summary>
    Public Sub FlagAll()
        For i As Integer = 0 To WindowCounter
            WindowFlag(i) = True
        Next
    End Sub

    ''' <summary>
    ''' Composes the screen: background, then every window's image clipped to its area (copied
    ''' without blending for BlockBlit windows), the highlight of the minimize or quit button, and
    ''' the tooltip. Returns the Game.ScreenWidth by Game.ScreenHeight image.
    ''' </summary>
    Public Overridable Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        DrawMod.DrawSimple(g, OwnBackground, 0, 0)
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        For i As Integer = 0 To WindowCounter
            Dim bm As Bitmap = WindowList(i).Paint()
            g.SetClip(New Rectangle(WindowX(i), WindowY(i), WindowW(i), WindowH(i)))
            If WindowList(i).BlockBlit Then g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawMod.DrawSimple(g, bm, WindowX(i), WindowY(i))
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
            g.ResetClip()
            WindowFlag(i) = False
        Next
        If doMinimize Then DrawMod.DrawRectangle(g, Game.ScreenWidth - 52, 1, 24, 23, 255, 255, 255, 255, 2)
        If doQuit Then DrawMod.DrawRectangle(g, Game.ScreenWidth - 28, 1, 24, 23, 255, 255, 255, 255, 2)
        PaintToolTip(g)
        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Draws the game's tooltip (EditObj.TipTitle and TipText) in a dark box beside the point
    ''' where Form1 last saw the tip change, kept inside the screen.
    ''' </summary>
    Private Sub PaintToolTip(ByVal g As Graphics)
        If Len(Game.EditObj.TipText) = 0 And Len(Game.EditObj.TipTitle) = 0 Then Exit Sub
        Dim f As Form1 = FormRef
        If IsNothing(f) Then f = TryCast(Game.FormRef, Form1)
        If IsNothing(f) Then Exit Sub
        Dim titlefont As New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel)
        Dim textfont As New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim s1 As SizeF = g.MeasureString(Game.EditObj.TipTitle, titlefont)
        Dim s2 As SizeF = g.MeasureString(Game.EditObj.TipText, textfont)
        Dim titleh As Integer = 0
        If Len(Game.EditObj.TipTitle) > 0 Then titleh = CInt(s1.Height) + 2
        Dim w As Integer = CInt(Math.Max(s1.Width, s2.Width)) + 10
        Dim h As Integer = titleh + CInt(s2.Height) + 8
        Dim x As Integer = f.LastTipX + 16
        Dim y As Integer = f.LastTipY + 16
        If x + w > Game.ScreenWidth Then x = Game.ScreenWidth - w
        If y + h > Game.ScreenHeight Then y = f.LastTipY - h - 4
        If x < 0 Then x = 0
        If y < 0 Then y = 0
        DrawMod.DrawBlock(g, x, y, w, h, 0, 0, 0, 210)
        DrawMod.DrawRectangle(g, x, y, w, h, 200, 200, 200, 255, 1)
        If titleh > 0 Then DrawMod.DrawTextColoured(g, Game.EditObj.TipTitle, titlefont, x + 5, y + 4, Color.Yellow)
        DrawMod.DrawTextColoured(g, Game.EditObj.TipText, textfont, x + 5, y + 4 + titleh, Color.White)
    End Sub

    ''' <summary>
    ''' Hands a window-level command list to the screen result: 3 switches screen, 5 opens a
    ''' pop-up, 6 closes it. Returns True when the result must go back to Form1 at once.
    ''' </summary>
    Private Function TakeCommands(ByVal wr As WindowReturnClass, ByVal sr As ScreenReturnClass) As Boolean
        For i As Integer = 0 To wr.Counter
            If wr.CommandType(i) = 3 Then
                sr.NewScreen = wr.CommandData(i)
                Return True
            End If
            If wr.CommandType(i) = 5 Then
                sr.OpenPopUp = True
                sr.NewScreen = wr.CommandData(i)
                Return True
            End If
            If wr.CommandType(i) = 6 Then
                sr.ClosePopUp = True
                sr.NewScreen = 0
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Index of the first window whose area strictly contains x,y, -1 for none.
    ''' </summary>
    Private Function WindowAt(ByVal x As Integer, ByVal y As Integer) As Integer
        For i As Integer = 0 To WindowCounter
            If x > WindowX(i) And x < WindowX(i) + WindowW(i) And y > WindowY(i) And y < WindowY(i) + WindowH(i) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' A press of button b (1 left, 2 right) at x,y goes to the window under it.
    ''' </summary>
    Public Overridable Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim i As Integer = WindowAt(x, y)
        If i = -1 Then Return sr
        Dim wr As WindowReturnClass = WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
        WindowFlag(i) = wr.Flag
        If TakeCommands(wr, sr) Then Return sr
        sr.flag = wr.Flag
        Return sr
    End Function

    ''' <summary>
    ''' A release goes to every window, so a drag that ends outside its window still ends.
    ''' </summary>
    Public Overridable Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer, ByVal b As MouseButtons) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        For i As Integer = 0 To WindowCounter
            Dim wr As WindowReturnClass = WindowList(i).HandleMouseUp(x - WindowX(i), y - WindowY(i))
            If wr.Flag Then
                WindowFlag(i) = True
                sr.flag = True
            End If
            If TakeCommands(wr, sr) Then Return sr
        Next
        Return sr
    End Function

    ''' <summary>
    ''' A move goes to the window under the pointer; a highlight left in another window is
    ''' cleared.
    ''' </summary>
    Public Overridable Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim i As Integer = WindowAt(x, y)
        If i = -1 Then
            If LastOverlayWindow > 0 Then
                ClearOverlaySpecificWindow(LastOverlayWindow)
                sr.flag = True
            End If
            Return sr
        End If
        Dim wr As WindowReturnClass = WindowList(i).HandleMouseMove(x - WindowX(i), y - WindowY(i))
        If wr.Flag Then WindowFlag(i) = True
        If LastOverlayWindow > 0 And LastOverlayWindow <> WindowID(i) Then
            ClearOverlaySpecificWindow(LastOverlayWindow)
            sr.flag = True
        End If
        If wr.Overlay Then LastOverlayWindow = WindowID(i)
        If TakeCommands(wr, sr) Then Return sr
        If wr.Flag Then sr.flag = True
        Return sr
    End Function

    ''' <summary>
    ''' A key (key code nr) goes to every window, last added first.
    ''' </summary>
    Public Overridable Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        For i As Integer = WindowCounter To 0 Step -1
            Dim wr As WindowReturnClass = WindowList(i).HandleKeyPress(nr)
            If wr.Flag Then
                WindowFlag(i) = True
                sr.flag = True
            End If
            If TakeCommands(wr, sr) Then Return sr
        Next
        Return sr
    End Function

    ''' <summary>
    ''' A key release; windows take no key releases, so nothing changes unless a screen overrides
    ''' this.
    ''' </summary>
    Public Overridable Function HandleKeyup(ByVal nr As Integer) As ScreenReturnClass
        Return New ScreenReturnClass
    End Function

    ''' <summary>
    ''' A timer tick goes to every window, last added first.
    ''' </summary>
    Public Overridable Function HandleTimer() As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        For i As Integer = WindowCounter To 0 Step -1
            Dim wr As WindowReturnClass = WindowList(i).HandleTimer()
            If wr.Flag Then
                WindowFlag(i) = True
                sr.flag = True
                If TakeCommands(wr, sr) Then Return sr
            End If
        Next
        Return sr
    End Function

    ''' <summary>
    ''' Clears the tooltip, then lets the window under x,y set it.
    ''' </summary>
    Public Overridable Sub HandleTooltip(ByVal x As Integer, ByVal y As Integer)
        Game.EditObj.TipText = ""
        Game.EditObj.TipTitle = ""
        Game.EditObj.TipButton = False
        Dim i As Integer = WindowAt(x, y)
        If i > -1 Then WindowList(i).HandleToolTip(x - WindowX(i), y - WindowY(i))
    End Sub

    ''' <summary>
    ''' Brings every window up to date with the game and marks all of them changed.
    ''' </summary>
    Public Overridable Sub DoRefresh()
        For i As Integer = 0 To WindowCounter
            WindowList(i).DoRefresh()
            WindowFlag(i) = True
        Next
    End Sub

    ''' <summary>
    ''' Approximate memory use in kilobytes of the screen's two bitmaps and all windows.
    ''' </summary>
    Public Function GetMemorySize() As Integer
        Dim tot As Integer = 2 * (32 * Game.ScreenWidth * Game.ScreenHeight) / 8000
        For i As Integer = 0 To WindowCounter
            tot = tot + WindowList(i).GetMemorySize()
        Next
        Return tot
    End Function

    ''' <summary>
    ''' Frees the screen's bitmaps and its windows; the screen is not used afterwards.
    ''' </summary>
    Public Overridable Sub Dispose()
        For i As Integer = 0 To WindowCounter
            WindowList(i).Dispose()
        Next
        WindowCounter = -1
        If Not IsNothing(OwnBitmap) Then OwnBitmap.Dispose()
        If Not IsNothing(OwnBackground) Then OwnBackground.Dispose()
        OwnBitmap = Nothing
        OwnBackground = Nothing
    End Sub
End Class
