Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

''' <summary>
''' A block of text wrapped into an area of Width pixels and Lines lines of LineHeight pixels.
''' Paint returns a bitmap of that size: the part of the background bitmap under the area
''' (at BackX, BackY) with the wrapped text drawn on it, so the caller can draw it back at the same
''' spot. Text wraps at spaces, and "\r\n", "\n" or "|" break a line.
''' </summary>
Public Class TextAreaClass
    Private game As GameClass
    Public Width As Integer
    Public Lines As Integer
    Public TextFont As Font
    Public Title As String
    Public ShowTitle As Boolean
    Public Text As String
    Public TextColor As Color
    ''' <summary>First wrapped line shown (scroll position).</summary>
    Public TopLine As Integer
    Public LineHeight As Integer
    Public BackBitmap As Bitmap
    Public BackX As Integer
    Public BackY As Integer
    ''' <summary>Each line centred horizontally (else left aligned).</summary>
    Public Centered As Boolean
    ''' <summary>The background bitmap shows through (else the area is cleared to transparent).</summary>
    Public UseBack As Boolean
    Public Margin As Integer
    ''' <summary>The block of lines is centred vertically in the area (else it starts at the top).</summary>
    Public MiddleAligned As Boolean

    Public Sub New(ByRef tgame As GameClass, ByVal w As Integer, ByVal nrlines As Integer, ByVal tfont As Font, ByVal ttitle As String, ByVal tshowtitle As Boolean, ByVal ttext As String, ByVal tcol As Color, ByVal ttopline As Integer, ByVal tlineheight As Integer, ByRef tback As Bitmap, ByVal bx As Integer, ByVal by As Integer, ByVal tcentered As Boolean, ByVal tuseback As Boolean, ByVal tmargin As Integer, ByVal tmiddle As Boolean)
        game = tgame
        Width = w
        Lines = nrlines
        TextFont = tfont
        Title = ttitle
        ShowTitle = tshowtitle
        Text = ttext
        TextColor = tcol
        TopLine = ttopline
        LineHeight = tlineheight
        BackBitmap = tback
        BackX = bx
        BackY = by
        Centered = tcentered
        UseBack = tuseback
        Margin = tmargin
        MiddleAligned = tmiddle
    End Sub

    ''' <summary>Splits the text into lines that fit Width less twice the margin.</summary>
    Private Function WrapLines(ByVal g As Graphics) As ArrayList
        Dim result As New ArrayList
        Dim paragraphs() As String
        Dim words() As String
        Dim line, test As String
        Dim maxw As Single = Width - 2 * Margin
        Dim t As String = Text
        If IsNothing(t) Then t = ""
        t = t.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace("|", vbLf)
        If ShowTitle And Len(Title) > 0 Then result.Add(Title)
        paragraphs = t.Split(CChar(vbLf))
        For Each p As String In paragraphs
            words = p.Split(" "c)
            line = ""
            For Each w As String In words
                If line = "" Then test = w Else test = line & " " & w
                If g.MeasureString(test, TextFont).Width > maxw And line <> "" Then
                    result.Add(line)
                    line = w
                Else
                    line = test
                End If
            Next
            result.Add(line)
        Next
        Return result
    End Function

    ''' <summary>Draws the wrapped text over the background and returns the area's bitmap.</summary>
    Public Function Paint() As Bitmap
        Dim h As Integer = Math.Max(1, Lines * LineHeight)
        Dim bm As New Bitmap(Math.Max(1, Width), h)
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim alllines As ArrayList
        Dim i, n, y As Integer
        Dim x As Single
        Dim sz As SizeF
        Dim br As New SolidBrush(TextColor)

        g.Clear(Color.Transparent)
        If UseBack And Not IsNothing(BackBitmap) Then
            g.DrawImage(BackBitmap, New Rectangle(0, 0, bm.Width, bm.Height), New Rectangle(BackX, BackY, bm.Width, bm.Height), GraphicsUnit.Pixel)
        End If
        g.TextRenderingHint = TextRenderingHint.AntiAlias
        g.SmoothingMode = SmoothingMode.AntiAlias

        alllines = WrapLines(g)
        n = Math.Min(Lines, alllines.Count - TopLine)
        If n < 0 Then n = 0
        y = 0
        If MiddleAligned Then y = CInt((h - n * LineHeight) / 2)
        For i = 0 To n - 1
            Dim s As String = CStr(alllines(TopLine + i))
            sz = g.MeasureString(s, TextFont)
            If Centered Then x = (Width - sz.Width) / 2 Else x = Margin
            g.DrawString(s, TextFont, br, x, y + i * LineHeight)
        Next
        br.Dispose()
        g.Dispose()
        Return bm
    End Function
End Class
