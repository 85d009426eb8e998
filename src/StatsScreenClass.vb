''' <summary>
''' Screen for the statistics screen: a plain window titled "Statistics" with a Back button; Back or
''' Escape returns to the first screen (screen 1).
''' </summary>
Public Class StatsScreenClass
    Inherits PlainScreenClass

    Public Sub New(ByRef tgame As GameClass)
        MyBase.New(tgame, Nothing, "Statistics")
    End Sub
End Class
