''' <summary>
''' Base of every panel a screen holds. A window owns its image (OwnBitmap) and a clean copy of its
''' background (BackBitmap), a list of controls (sub-parts) drawn onto OwnBitmap at their
''' positions, and a list of mouse regions with tooltip texts and click codes. Screens call the
''' Overridable handlers with coordinates already made local to the window; each handler returns a
''' WindowReturnClass.
''' </summary>
Public Class WindowClass
    Public game As GameClass
    ''' <summary>
    ''' The window's finished image, which the screen copies to the window's position.
    ''' </summary>
    Public OwnBitmap As Bitmap
    ''' <summary>
    ''' The background alone, used to wipe a control's area before it is redrawn or removed.
    ''' </summary>
    Public BackBitmap As Bitmap
    ''' <summary>
    ''' Set when the screen should copy this window's image over its area without blending.
    ''' </summary>
    Public BlockBlit As Boolean

    ''' <summary>
    ''' Sub-parts: the control, its place and size inside the window, the id AddSubPart returned,
    ''' SubPartFlag True while it must be redrawn, and SubPartOverlay True for controls that show a
    ''' highlight when the pointer is over them. SubPartCounter is the highest used index, -1 for
    ''' none.
    ''' </summary>
    Public SubPartList() As SubPartClass
    Public SubPartX() As Integer
    Public SubPartY() As Integer
    Public SubPartW() As Integer
    Public SubPartH() As Integer
    Public SubPartID() As Integer
    Public SubPartFlag() As Boolean
    Public SubPartOverlay() As Boolean
    Public SubPartCounter As Integer = -1
    ''' <summary>
    ''' Last id handed out by AddSubPart; ids start at 1 so 0 can mean "no sub-part".
    ''' </summary>
    Public SubPartIDCounter As Integer
    ''' <summary>
    ''' Index of the sub-part now drawn highlighted, -1 for none.
    ''' </summary>
    Public OverlayNr As Integer = -1

    ''' <summary>
    ''' Mouse regions: rectangle, tooltip title and text, and the click code (0 or below for
    ''' regions that only carry a tooltip). MouseCounter is the highest used index, -1 for none.
    ''' </summary>
    Public MouseRect() As Rectangle
    Public MouseTitle() As String
    Public MouseText() As String
    Public MouseData() As Integer
    Public MouseCounter As Integer = -1

    ''' <summary>
    ''' How the background is made, kept so NewBackGroundAndClearAll can rebuild it.
    ''' </summary>
    Private ShadeAlpha As Integer
    Private BackSprite As Integer
    Private TileSprite As Boolean
    Private Frame As Boolean
    Private FrameGrey As Integer
    Private Opaque As Boolean
    Private Title As String
    Private TitleCenter As Boolean
    Private ScreenBitmap As Bitmap
    Private ScreenX As Integer
    Private ScreenY As Integer

    ''' <summary>
    ''' Builds a twidth by theight window. Its background is, in order: opaque black (tOpaque), the
    ''' part of screenbitmap at sx,sy (when given), a black shade of alpha tShade (-1 for none),
    ''' the sprite tBackSprite (-1 for none; tiled when tTile, else stretched over the window), a
    ''' frame of grey level tFrameGrey (tFrame) and the title (centred when tTitleCenter).
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal twidth As Integer, ByVal theight As Integer, Optional ByVal tShade As Integer = -1, Optional ByVal tBackSprite As Integer = -1, Optional ByVal tFrame As Boolean = False, Optional ByVal tFrameGrey As Integer = 0, Optional ByVal tOpaque As Boolean = True, Optional ByVal tTitle As String = "", Optional ByVal tTitleCenter As Boolean = True, Optional ByRef screenbitmap As Bitmap = Nothing, Optional ByVal sx As Integer = -1, Optional ByVal sy As Integer = -1, Optional ByVal tTile As Boolean = True)
        game = tgame
        ShadeAlpha = tShade
        BackSprite = tBackSprite
        Frame = tFrame
        FrameGrey = tFrameGrey
        Opaque = tOpaque
        Title = tTitle
        TitleCenter = tTitleCenter
        ScreenBitmap = screenbitmap
        ScreenX = sx
        ScreenY = sy
        TileSprite = tTile
        ReDim SubPartList(0), SubPartX(0), SubPartY(0), SubPartW(0), SubPartH(0), SubPartID(0), SubPartFlag(0), SubPartOverlay(0)
        ReDim MouseRect(0), MouseTitle(0), MouseText(0), MouseData(0)
        MakeBackground(twidth, theight)
    End Sub

    ''' <summary>
    ''' Draws BackBitmap afresh at the given size and copies it into a new OwnBitmap.
    ''' </summary>
    Private Sub MakeBackground(ByVal w As Integer, ByVal h As Integer)
        If w < 1 Then w = 1
        If h < 1 Then h = 1
        BackBitmap = New Bitmap(w, h, Imaging.PixelFormat.Format32bppPArgb)
        BackBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Dim g As Graphics = Graphics.FromImage(BackBitmap)
        If Opaque Then g.Clear(Color.Black) Else g.Clear(Color.Transparent)
        If Not IsNothing(ScreenBitmap) And ScreenX > -1 And ScreenY > -1 Then
            DrawMod.DrawSimplePart2(g, ScreenBitmap, New Rectangle(ScreenX, ScreenY, w, h), New Rectangle(0, 0, w, h))
        End If
        If ShadeAlpha > -1 Then
            DrawMod.DrawBlock(g, 0, 0, w, h, 0, 0, 0, Math.Min(255, ShadeAlpha))
        End If
        If BackSprite > -1 Then
            Dim bm As Bitmap = BitmapStore.GetBitmap(BackSprite, 0)
            If TileSprite Then
                For tx As Integer = 0 To w - 1 Step bm.Width
                    For ty As Integer = 0 To h - 1 Step bm.Height
                        DrawMod.DrawSimple(g, bm, tx, ty)
                    Next
                Next
            Else
                DrawMod.DrawSimplePart2(g, bm, New Rectangle(0, 0, bm.Width, bm.Height), New Rectangle(0, 0, w, h))
            End If
        End If
        If Frame Then
            DrawMod.DrawRectangle(g, 0, 0, w - 1, h - 1, FrameGrey, FrameGrey, FrameGrey, 255, 1)
        End If
        If Len(Title) > 0 Then
            Dim f As New Font("Arial Black", 19, FontStyle.Regular, GraphicsUnit.Pixel)
            Dim tx As Integer = 10
            If TitleCenter Then tx = CInt((w - g.MeasureString(Title, f).Width) / 2)
            DrawMod.DrawTextColouredOutline(g, Title, f, tx, 10, Color.White, False)
        End If
        g.Dispose()
        OwnBitmap = New Bitmap(w, h, Imaging.PixelFormat.Format32bppPArgb)
        OwnBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g = Graphics.FromImage(OwnBitmap)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        DrawMod.DrawSimple(g, BackBitmap, 0, 0)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Starts the window over on a fresh background of w by h (with tbackground as its sprite when
    ''' given): everything drawn is wiped and every sub-part is marked to be drawn again.
    ''' </summary>
    Public Sub NewBackGroundAndClearAll(ByVal w As Integer, ByVal h As Integer, Optional ByVal tbackground As Integer = -1)
        If tbackground > -1 Then BackSprite = tbackground
        MakeBackground(w, h)
        OverlayNr = -1
        For i As Integer = 0 To SubPartCounter
            SubPartFlag(i) = True
        Next
    End Sub

    ''' <summary>
    ''' Adds a control at x,y with a w by h hit area and returns its id. toverlay 1 makes the
    ''' control show its highlighted image while the pointer is over it. It is drawn on the next
    ''' Paint.
    ''' </summary>
    Public Function AddSubPart(ByVal tpart As SubPartClass, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal toverlay As Integer) As Integer
        SubPartCounter = SubPartCounter + 1
        SubPartIDCounter = SubPartIDCounter + 1
        ReDim Preserve SubPartList(SubPartCounter)
        ReDim Preserve SubPartX(SubPartCounter)
        ReDim Preserve SubPartY(SubPartCounter)
        ReDim Preserve SubPartW(SubPartCounter)
        ReDim Preserve SubPartH(SubPartCounter)
        ReDim Preserve SubPartID(SubPartCounter)
        ReDim Preserve SubPartFlag(SubPartCounter)
        ReDim Preserve SubPartOverlay(SubPartCounter)
        SubPartList(SubPartCounter) = tpart
        SubPartX(SubPartCounter) = x
        SubPartY(SubPartCounter) = y
        SubPartW(SubPartCounter) = w
        SubPartH(SubPartCounter) = h
        SubPartID(SubPartCounter) = SubPartIDCounter
        SubPartFlag(SubPartCounter) = True
        SubPartOverlay(SubPartCounter) = (toverlay = 1)
        Return SubPartIDCounter
    End Function

    ''' <summary>
    ''' Wipes the control with this id off the window and drops it; an unknown id does nothing.
    ''' </summary>
    Public Sub RemoveSubPart(ByVal tid As Integer)
        Dim nr As Integer = SubpartNr(tid)
        If nr = -1 Then Exit Sub
        WipeSubPart(nr)
        If OverlayNr = nr Then
            OverlayNr = -1
        ElseIf OverlayNr > nr Then
            OverlayNr = OverlayNr - 1
        End If
        For i As Integer = nr To SubPartCounter - 1
            SubPartList(i) = SubPartList(i + 1)
            SubPartX(i) = SubPartX(i + 1)
            SubPartY(i) = SubPartY(i + 1)
            SubPartW(i) = SubPartW(i + 1)
            SubPartH(i) = SubPartH(i + 1)
            SubPartID(i) = SubPartID(i + 1)
            SubPartFlag(i) = SubPartFlag(i + 1)
            SubPartOverlay(i) = SubPartOverlay(i + 1)
        Next
        SubPartCounter = SubPartCounter - 1
        If SubPartCounter > -1 Then
            ReDim Preserve SubPartList(SubPartCounter)
            ReDim Preserve SubPartX(SubPartCounter)
            ReDim Preserve SubPartY(SubPartCounter)
            ReDim Preserve SubPartW(SubPartCounter)
            ReDim Preserve SubPartH(SubPartCounter)
            ReDim Preserve SubPartID(SubPartCounter)
            ReDim Preserve SubPartFlag(SubPartCounter)
            ReDim Preserve SubPartOverlay(SubPartCounter)
        End If
    End Sub

    ''' <summary>
    ''' Index in SubPartList of the control with this id, -1 when there is none.
    ''' </summary>
    Public Function SubpartNr(ByVal tid As Integer) As Integer
        For i As Integer = 0 To SubPartCounter
            If SubPartID(i) = tid Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Copies the background back over the area the control at index nr covers.
    ''' </summary>
    Private Sub WipeSubPart(ByVal nr As Integer)
        Dim w As Integer = SubPartW(nr)
        Dim h As Integer = SubPartH(nr)
        If Not IsNothing(SubPartList(nr).OwnBitmap) Then
            w = Math.Max(w, SubPartList(nr).OwnBitmap.Width)
            h = Math.Max(h, SubPartList(nr).OwnBitmap.Height)
        End If
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        DrawMod.DrawSimplePart(g, BackBitmap, New Rectangle(SubPartX(nr), SubPartY(nr), w, h))
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the image bm of the control at index nr over a wiped area.
    ''' </summary>
    Private Sub PutSubPart(ByVal nr As Integer, ByVal bm As Bitmap)
        WipeSubPart(nr)
        If IsNothing(bm) Then Exit Sub
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawSimple(g, bm, SubPartX(nr), SubPartY(nr))
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Puts the control's current image (without painting it again) onto the window, for callers
    ''' that changed the control's bitmap themselves.
    ''' </summary>
    Public Sub PaintCurrentBitmap(ByVal tid As Integer)
        Dim nr As Integer = SubpartNr(tid)
        If nr = -1 Then Exit Sub
        PutSubPart(nr, SubPartList(nr).OwnBitmap)
    End Sub

    ''' <summary>
    ''' Adds a mouse region with its tooltip title and text and its click code.
    ''' </summary>
    Public Sub AddMouse(ByVal trect As Rectangle, ByVal ttitle As String, ByVal ttext As String, ByVal tdata As Integer)
        MouseCounter = MouseCounter + 1
        ReDim Preserve MouseRect(MouseCounter)
        ReDim Preserve MouseTitle(MouseCounter)
        ReDim Preserve MouseText(MouseCounter)
        ReDim Preserve MouseData(MouseCounter)
        MouseRect(MouseCounter) = trect
        MouseTitle(MouseCounter) = ttitle
        MouseText(MouseCounter) = ttext
        MouseData(MouseCounter) = tdata
    End Sub

    Public Sub ClearMouse()
        MouseCounter = -1
        ReDim MouseRect(0), MouseTitle(0), MouseText(0), MouseData(0)
    End Sub

    ''' <summary>
    ''' Drops the highlight: the highlighted control is drawn normally on the next Paint.
    ''' </summary>
    Public Sub ClearOverlay()
        If OverlayNr > -1 And OverlayNr <= SubPartCounter Then SubPartFlag(OverlayNr) = True
        OverlayNr = -1
    End Sub

    ''' <summary>
    ''' Redraws every control marked in SubPartFlag (the highlighted one in its highlighted state)
    ''' and returns the window's image.
    ''' </summary>
    Public Overridable Function Paint() As Bitmap
        For i As Integer = 0 To SubPartCounter
            If SubPartFlag(i) Then
                If i = OverlayNr Then
                    PutSubPart(i, SubPartList(i).PaintOverlay())
                Else
                    PutSubPart(i, SubPartList(i).Paint())
                End If
                SubPartFlag(i) = False
            End If
        Next
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Brings the window up to date with the game; by default every control is drawn again.
    ''' </summary>
    Public Overridable Sub DoRefresh()
        For i As Integer = 0 To SubPartCounter
            SubPartFlag(i) = True
        Next
    End Sub

    ''' <summary>
    ''' A click at x,y: the first control that contains it gets the click and is redrawn.
    ''' </summary>
    Public Overridable Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                SubPartFlag(i) = True
                tempreturn.SetFlag(True)
                Return tempreturn
            End If
        Next
        Return tempreturn
    End Function

    ''' <summary>
    ''' The button is released: every control being dragged, and the control under the pointer,
    ''' hear of it; those that answer are redrawn.
    ''' </summary>
    Public Overridable Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        For i As Integer = 0 To SubPartCounter
            If SubPartList(i).Scroller Or (x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i)) Then
                If SubPartList(i).HandleMouseUp(x - SubPartX(i), y - SubPartY(i)) > -1 Then
                    SubPartFlag(i) = True
                    tempreturn.SetFlag(True)
                End If
            End If
        Next
        Return tempreturn
    End Function

    ''' <summary>
    ''' The pointer moves to x,y: the control under it may follow a drag, and a control added with
    ''' overlay is drawn highlighted (Overlay is then set in the result). Leaving a highlighted
    ''' control draws it normally again.
    ''' </summary>
    Public Overridable Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                If SubPartList(i).MouseMove(x - SubPartX(i), y - SubPartY(i)) Then
                    SubPartFlag(i) = True
                    tempreturn.SetFlag(True)
                End If
                If SubPartOverlay(i) Then
                    If OverlayNr <> i Then
                        ClearOverlay()
                        OverlayNr = i
                        SubPartFlag(i) = True
                        tempreturn.SetFlag(True)
                    End If
                    tempreturn.Overlay = True
                    Return tempreturn
                End If
                Exit For
            End If
        Next
        If OverlayNr > -1 Then
            ClearOverlay()
            tempreturn.SetFlag(True)
        End If
        Return tempreturn
    End Function

    ''' <summary>
    ''' A key press (key code nr); by default a window ignores keys.
    ''' </summary>
    Public Overridable Function HandleKeyPress(ByVal nr As Integer) As WindowReturnClass
        Return New WindowReturnClass
    End Function

    ''' <summary>
    ''' A timer tick; by default nothing changes.
    ''' </summary>
    Public Overridable Function HandleTimer() As WindowReturnClass
        Return New WindowReturnClass
    End Function

    ''' <summary>
    ''' Sets the game's tooltip for the pointer at x,y: a control's Descript first, else the first
    ''' mouse region that contains the point.
    ''' </summary>
    Public Overridable Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        For t As Integer = 0 To SubPartCounter
            If x > SubPartX(t) And x < SubPartX(t) + SubPartW(t) And y > SubPartY(t) And y < SubPartY(t) + SubPartH(t) Then
                If SubPartList(t).Descript > "" Then
                    game.EditObj.TipButton = True
                    game.EditObj.TipTitle = ""
                    game.EditObj.TipText = SubPartList(t).Descript
                    Return
                End If
            End If
        Next
        For t As Integer = 0 To MouseCounter
            If x > MouseRect(t).X And x < MouseRect(t).X + MouseRect(t).Width And y > MouseRect(t).Y And y < MouseRect(t).Y + MouseRect(t).Height Then
                If MouseData(t) > 0 Then game.EditObj.TipButton = True
                game.EditObj.TipTitle = MouseTitle(t)
                game.EditObj.TipText = MouseText(t)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Approximate memory use in kilobytes of the window's two bitmaps and its controls' bitmaps.
    ''' </summary>
    Public Function GetMemorySize() As Integer
        Dim tot As Integer = 2 * (32 * OwnBitmap.Width * OwnBitmap.Height) / 8000
        For i As Integer = 0 To SubPartCounter
            If Not IsNothing(SubPartList(i).OwnBitmap) Then tot = tot + (32 * SubPartList(i).OwnBitmap.Width * SubPartList(i).OwnBitmap.Height) / 8000
        Next
        Return tot
    End Function

    ''' <summary>
    ''' Frees the window's bitmaps; the window is not used afterwards.
    ''' </summary>
    Public Overridable Sub Dispose()
        If Not IsNothing(OwnBitmap) Then OwnBitmap.Dispose()
        If Not IsNothing(BackBitmap) Then BackBitmap.Dispose()
        OwnBitmap = Nothing
        BackBitmap = Nothing
    End Sub
End Class
