''' <summary>
''' The answer of HandyFunctionsClass.CanProduceItem: result is True when the item can be made,
''' reason says why not when it is False.
''' </summary>
Public Class CanProduceItemResult
    Public result As Boolean
    Public reason As String
End Class
