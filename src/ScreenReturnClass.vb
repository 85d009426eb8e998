''' <summary>
''' What a screen handler hands back to Form1: NewScreen above 0 switches to that screen (or opens
''' it as a pop-up when OpenPopUp is set), ClosePopUp returns to the stored screen, and flag asks
''' for a repaint.
''' </summary>
Public Class ScreenReturnClass
    Public NewScreen As Integer
    Public OpenPopUp As Boolean
    Public ClosePopUp As Boolean
    Public flag As Boolean
End Class
