''' <summary>
''' Screen for the subformation type editor: a plain window titled "Subformation Types" with a Back
''' button; Back or Escape returns to the first screen (screen 1).
''' </summary>
Public Class SFScreenClass
    Inherits PlainScreenClass

    ''' <summary>
    ''' tBradatro draws the Back button in the game's gradient style.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1, Optional ByVal tBradatro As Boolean = False)
        MyBase.New(tgame, tformref, "Subformation Types", tBradatro)
    End Sub
End Class
