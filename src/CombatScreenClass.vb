''' <summary>
''' Screen for the combat screen: a plain window titled "Combat" with a Back button; Back or Escape
''' returns to the first screen (screen 1).
''' </summary>
Public Class CombatScreenClass
    Inherits PlainScreenClass

    Public Sub New(ByRef tgame As GameClass)
        MyBase.New(tgame, Nothing, "Combat")
    End Sub
End Class
