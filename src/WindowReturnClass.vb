''' <summary>
''' What a window handler hands back to its screen: a list of commands (CommandType with
''' CommandData, Counter the highest used index, -1 for none), Flag when the window changed and
''' needs a repaint, and Overlay when the window drew a mouse-over highlight.
''' </summary>
Public Class WindowReturnClass
    Public Counter As Integer = -1
    Public CommandType() As Integer
    Public CommandData() As Integer
    Public Flag As Boolean
    Public Overlay As Boolean

    Public Sub New()
        ReDim CommandType(0)
        ReDim CommandData(0)
    End Sub

    ''' <summary>
    ''' Appends one command; the screen reads them in the order they were added.
    ''' </summary>
    Public Sub AddCommand(ByVal tType As Integer, ByVal tData As Integer)
        Counter = Counter + 1
        ReDim Preserve CommandType(Counter)
        ReDim Preserve CommandData(Counter)
        CommandType(Counter) = tType
        CommandData(Counter) = tData
    End Sub

    Public Sub SetFlag(ByVal tFlag As Boolean)
        Flag = tFlag
    End Sub
End Class
