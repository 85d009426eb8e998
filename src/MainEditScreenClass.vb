''' <summary>
''' Screen for the scenario editor: a plain window titled "Editor" with a Back button; Back or
''' Escape returns to the first screen (screen 1).
''' </summary>
Public Class MainEditScreenClass
    Inherits PlainScreenClass

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tformref, "Editor")
    End Sub
End Class
