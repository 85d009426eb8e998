''' <summary>
''' Lower panel "Preferences": shows the current preferences. A click anywhere on it closes it, and
''' the screen puts the unit panel back in its place.
''' </summary>
Public Class PrefsWindowClass
    Inherits PlainPanelWindowClass

    Public Sub New(ByRef tgame As GameClass, ByVal screenbitmap As Bitmap, ByVal sx As Integer, ByVal sy As Integer)
        MyBase.New(tgame, "Preferences", screenbitmap, sx, sy)
    End Sub

    Protected Overrides Sub DrawLines(ByVal g As Graphics, ByRef ty As Integer)
        If game.EditObj.PrefShowFOW Then
            DrawLine(g, "Show fog of war: yes", ty)
        Else
            DrawLine(g, "Show fog of war: no", ty)
        End If
    End Sub
End Class
