''' <summary>
''' Research overview, 1024 by 768 over the middle of the screen: the research points of the
''' regime whose turn it is and every research field, marked when it is researched. A click
''' closes it and the unit panel comes back.
''' </summary>
Public Class PlayResearchWindowClass
    Inherits WindowClass

    Public Sub New(ByRef tgame As GameClass)
        MyBase.New(tgame, 1024, 768, 200, -1, True, 160, True, "Research")
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>
    ''' Research fields in two columns of up to 40 lines; fields that do not fit are left out.
    ''' </summary>
    Private Sub dostuff()
        NewBackGroundAndClearAll(OwnBitmap.Width, OwnBitmap.Height)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim f As New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim reg As Integer = game.Data.Turn
        DrawMod.DrawTextColoured(g, "Research points: " & Trim(Str(game.Data.RegimeObj(reg).ResPts)), f, 20, 45, Color.White)
        For i As Integer = 0 To Math.Min(game.Data.ResearchCounter, 79)
            Dim col As Color = Color.Gray
            Dim s As String = game.Data.ResearchObj(i).Name
            If i <= game.Data.RegimeObj(reg).ResField.GetUpperBound(0) AndAlso game.Data.RegimeObj(reg).ResField(i) Then
                col = Color.White
                s = s & " (researched)"
            End If
            DrawMod.DrawTextColoured(g, s, f, 20 + (i \ 40) * 500, 75 + (i Mod 40) * 16, col)
        Next
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Any click closes the window (1, 5) and brings back the unit panel (2, 20).
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        tempreturn.AddCommand(1, 5)
        tempreturn.AddCommand(2, 20)
        tempreturn.SetFlag(True)
        Return tempreturn
    End Function
End Class
