Imports System.IO
Imports System.Drawing.Imaging

''' <summary>
''' Keeps every sprite the program draws under a number. Image files are read from the graphics
''' folder under the program folder; a missing or unreadable file gets a blank transparent
''' placeholder. Numbers start at 1, so 0 (the value of a sprite never loaded) gives the placeholder.
''' Each sprite can be asked for at zoom -1 (half size), 0 (own size) and 1 (double size).
''' </summary>
Public Module BitmapStore
    ''' <summary>Size of the placeholder for a missing file: one hex.</summary>
    Private Const BLANKWIDTH As Integer = 64
    Private Const BLANKHEIGHT As Integer = 48

    ''' <summary>Highest used number; 0 is the placeholder slot.</summary>
    Private BitmapCounter As Integer = 0
    Private BitmapObj(0) As Bitmap
    Private BitmapSmall(0) As Bitmap
    Private BitmapBig(0) As Bitmap
    Private BitmapFileName(0) As String
    Private BitmapSystem(0) As Boolean
    Private BitmapFlagged(0) As Boolean

    ''' <summary>
    ''' Loads the image file under a new number and returns it. systemsprite keeps it out of
    ''' FlagForDelete (the program's own sprites outlive a scenario); zoomvariants makes the half
    ''' and double size copies at once (hex sprites drawn at every zoom).
    ''' </summary>
    Public Function AddFile(ByVal filename As String, ByVal systemsprite As Boolean, ByVal zoomvariants As Boolean) As Integer
        Dim nr As Integer
        ' A freed slot is used again before the lists grow.
        For nr = 1 To BitmapCounter
            If IsNothing(BitmapObj(nr)) Then Exit For
        Next
        If nr > BitmapCounter Then
            BitmapCounter = BitmapCounter + 1
            nr = BitmapCounter
            ReDim Preserve BitmapObj(BitmapCounter)
            ReDim Preserve BitmapSmall(BitmapCounter)
            ReDim Preserve BitmapBig(BitmapCounter)
            ReDim Preserve BitmapFileName(BitmapCounter)
            ReDim Preserve BitmapSystem(BitmapCounter)
            ReDim Preserve BitmapFlagged(BitmapCounter)
        End If
        SetSlot(nr, filename, systemsprite, zoomvariants)
        Return nr
    End Function

    ''' <summary>
    ''' Replaces the image under nr with the given file and returns the number to keep: nr itself,
    ''' or a new number when nr held nothing.
    ''' </summary>
    Public Function ReloadFile(ByVal nr As Integer, ByVal filename As String, ByVal systemsprite As Boolean, ByVal zoomvariants As Boolean) As Integer
        If nr < 1 Or nr > BitmapCounter Then Return AddFile(filename, systemsprite, zoomvariants)
        If IsNothing(BitmapObj(nr)) Then Return AddFile(filename, systemsprite, zoomvariants)
        FreeSlot(nr)
        SetSlot(nr, filename, systemsprite, zoomvariants)
        Return nr
    End Function

    ''' <summary>
    ''' The bitmap under nr at zoom -1, 0 or 1; the placeholder for a number that holds nothing.
    ''' </summary>
    Public Function GetBitmap(ByVal nr As Integer, Optional ByVal zoom As Integer = 0) As Bitmap
        If nr < 1 Or nr > BitmapCounter Then nr = 0
        If IsNothing(BitmapObj(nr)) Then nr = 0
        If IsNothing(BitmapObj(0)) Then BitmapObj(0) = MakeBlank(BLANKWIDTH, BLANKHEIGHT)
        If zoom < 0 Then
            If IsNothing(BitmapSmall(nr)) Then BitmapSmall(nr) = Scale(BitmapObj(nr), 0.5)
            Return BitmapSmall(nr)
        ElseIf zoom > 0 Then
            If IsNothing(BitmapBig(nr)) Then BitmapBig(nr) = Scale(BitmapObj(nr), 2)
            Return BitmapBig(nr)
        End If
        Return BitmapObj(nr)
    End Function

    Public Function GetWidth(ByVal nr As Integer, Optional ByVal zoom As Integer = 0) As Integer
        Return GetBitmap(nr, zoom).Width
    End Function

    Public Function Getheight(ByVal nr As Integer, Optional ByVal zoom As Integer = 0) As Integer
        Return GetBitmap(nr, zoom).Height
    End Function

    ''' <summary>
    ''' Frees the bitmap under nr; the number may be handed out again.
    ''' </summary>
    Public Sub RemoveBitmapNr(ByVal nr As Integer)
        If nr < 1 Or nr > BitmapCounter Then Exit Sub
        FreeSlot(nr)
    End Sub

    ''' <summary>
    ''' Marks every loaded sprite that is not a system sprite; a reload that follows gives out new
    ''' numbers and DeleteFlaggedBitmaps then frees the marked ones still held.
    ''' </summary>
    Public Sub FlagForDelete()
        Dim nr As Integer
        For nr = 1 To BitmapCounter
            If Not IsNothing(BitmapObj(nr)) And Not BitmapSystem(nr) Then BitmapFlagged(nr) = True
        Next
    End Sub

    ''' <summary>
    ''' Frees every sprite marked by FlagForDelete.
    ''' </summary>
    Public Sub DeleteFlaggedBitmaps()
        Dim nr As Integer
        For nr = 1 To BitmapCounter
            If BitmapFlagged(nr) Then FreeSlot(nr)
        Next
    End Sub

    Private Sub SetSlot(ByVal nr As Integer, ByVal filename As String, ByVal systemsprite As Boolean, ByVal zoomvariants As Boolean)
        BitmapFileName(nr) = filename
        BitmapSystem(nr) = systemsprite
        BitmapFlagged(nr) = False
        BitmapObj(nr) = LoadImage(filename)
        If zoomvariants Then
            BitmapSmall(nr) = Scale(BitmapObj(nr), 0.5)
            BitmapBig(nr) = Scale(BitmapObj(nr), 2)
        End If
    End Sub

    Private Sub FreeSlot(ByVal nr As Integer)
        If Not IsNothing(BitmapObj(nr)) Then BitmapObj(nr).Dispose()
        If Not IsNothing(BitmapSmall(nr)) Then BitmapSmall(nr).Dispose()
        If Not IsNothing(BitmapBig(nr)) Then BitmapBig(nr).Dispose()
        BitmapObj(nr) = Nothing
        BitmapSmall(nr) = Nothing
        BitmapBig(nr) = Nothing
        BitmapFileName(nr) = Nothing
        BitmapSystem(nr) = False
        BitmapFlagged(nr) = False
    End Sub

    ''' <summary>
    ''' Reads graphics/filename (backslashes taken as folder separators) into a 32 bit bitmap of
    ''' its own, so the file is not kept open. In .bmp files magenta is the transparent colour.
    ''' </summary>
    Private Function LoadImage(ByVal filename As String) As Bitmap
        If IsNothing(filename) OrElse Trim(filename) = "" Then Return MakeBlank(BLANKWIDTH, BLANKHEIGHT)
        Dim path As String = AppDomain.CurrentDomain.BaseDirectory & "graphics/" & Trim(filename).Replace("\", "/")
        If Not File.Exists(path) Then Return MakeBlank(BLANKWIDTH, BLANKHEIGHT)
        Try
            Dim bmp As Bitmap
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read), src As New Bitmap(fs)
                bmp = New Bitmap(src.Width, src.Height, PixelFormat.Format32bppPArgb)
                bmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.DrawImage(src, New Rectangle(0, 0, src.Width, src.Height), 0, 0, src.Width, src.Height, GraphicsUnit.Pixel)
                End Using
            End Using
            If LCase(path).EndsWith(".bmp") Then bmp.MakeTransparent(Color.FromArgb(255, 255, 0, 255))
            Return bmp
        Catch
            Return MakeBlank(BLANKWIDTH, BLANKHEIGHT)
        End Try
    End Function

    Private Function MakeBlank(ByVal w As Integer, ByVal h As Integer) As Bitmap
        Dim bmp As New Bitmap(w, h, PixelFormat.Format32bppPArgb)
        bmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Transparent)
        End Using
        Return bmp
    End Function

    Private Function Scale(ByVal src As Bitmap, ByVal factor As Double) As Bitmap
        Dim w As Integer = Math.Max(1, CInt(src.Width * factor))
        Dim h As Integer = Math.Max(1, CInt(src.Height * factor))
        Dim bmp As New Bitmap(w, h, PixelFormat.Format32bppPArgb)
        bmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
            g.DrawImage(src, New Rectangle(0, 0, w, h), 0, 0, src.Width, src.Height, GraphicsUnit.Pixel)
        End Using
        Return bmp
    End Function
End Module
