''' <summary>
''' A Form that can be pinned in place: with Moveable False the window ignores the system move
''' command, so it cannot be dragged by its title bar or moved from the window menu.
''' </summary>
Public Class ImmoveableForm
    Inherits Form

    Private Const WM_SYSCOMMAND As Integer = &H112
    Private Const SC_MOVE As Integer = &HF010

    Private MoveableValue As Boolean = True

    Public Property Moveable() As Boolean
        Get
            Return MoveableValue
        End Get
        Set(ByVal value As Boolean)
            MoveableValue = value
        End Set
    End Property

    Protected Overrides Sub WndProc(ByRef m As Message)
        If Not MoveableValue And m.Msg = WM_SYSCOMMAND Then
            ' The low four bits of the command are used by the system and must be masked off.
            If (m.WParam.ToInt32() And &HFFF0) = SC_MOVE Then Exit Sub
        End If
        MyBase.WndProc(m)
    End Sub
End Class
