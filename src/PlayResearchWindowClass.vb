''' <summary>
''' Research overview, 1024 by 768 over the middle of the screen: the research points of the
''' regime whose turn it is and every research field, marked when it is researched. A click
''' closes it and the unit panel comes back.
''' </summary>
Public Class PlayResearchWindowClass
    Inherits PlainPanelWindowClass

    Public Sub New(ByRef tgame As GameClass)
        MyBase.New(tgame, "Research", Nothing, -1, -1, 1024, 768, 200, True)
    End Sub

    ''' <summary>
    ''' Research fields in two columns of up to 40 lines; fields that do not fit are left out.
    ''' </summary>
    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        Dim f As New Font("Arial", 13, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim reg As Integer = game.Data.Turn
        DrawLine(g, "Research points: " & Trim(Str(game.Data.RegimeObj(reg).ResPts)), ty)
        For i As Integer = 0 To Math.Min(game.Data.ResearchCounter, 79)
            Dim col As Color = Color.Gray
            Dim s As String = game.Data.ResearchObj(i).Name
            If i <= game.Data.RegimeObj(reg).ResField.GetUpperBound(0) AndAlso game.Data.RegimeObj(reg).ResField(i) Then
                col = Color.White
                s = s & " (researched)"
            End If
            DrawMod.DrawTextColoured(g, s, f, 20 + (i \ 40) * 500, 75 + (i Mod 40) * 16, col)
        Next
    End Sub
End Class
