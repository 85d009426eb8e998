''' <summary>
''' Screen for the event editor: a plain window titled "Events" with a Back button; Back or Escape
''' returns to the first screen (screen 1).
''' </summary>
Public Class EventScreenClass
    Inherits PlainScreenClass

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tformref, "Events")
    End Sub
End Class
