''' <summary>
''' Base of every control a window holds (buttons, lists, sliders, text, maps). It owns the
''' bitmap the control draws into; the window copies that bitmap onto its own at the control's
''' position. The Overridable members are the input and drawing calls a window makes on a control;
''' each control overrides the ones it answers.
''' </summary>
Public Class SubPartClass
    ''' <summary>
    ''' The control's own image, sized by the constructor (or Resize).
    ''' </summary>
    Public OwnBitmap As Bitmap
    ''' <summary>
    ''' Tooltip text; a window shows it when the pointer rests on the control and it is not empty.
    ''' </summary>
    Public Descript As String = ""
    ''' <summary>
    ''' True while a drag on the control's scroller or track is in progress.
    ''' </summary>
    Public Scroller As Boolean
    ''' <summary>
    ''' True when the control reacts to the pointer moving over it.
    ''' </summary>
    Public MouseOver As Boolean

    Public Sub New(ByVal tw As Integer, ByVal th As Integer)
        Resize(tw, th)
    End Sub

    ''' <summary>
    ''' Replaces OwnBitmap with an empty transparent one of the new size.
    ''' </summary>
    Public Sub Resize(ByVal tw As Integer, ByVal th As Integer)
        If tw < 1 Then tw = 1
        If th < 1 Then th = 1
        If Not IsNothing(OwnBitmap) Then OwnBitmap.Dispose()
        OwnBitmap = New Bitmap(tw, th, Imaging.PixelFormat.Format32bppPArgb)
        OwnBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
    End Sub

    ''' <summary>
    ''' Wipes OwnBitmap to transparent.
    ''' </summary>
    Public Sub Clear()
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.Clear(Color.Transparent)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the control in its normal state and returns OwnBitmap.
    ''' </summary>
    Public Overridable Function Paint() As Bitmap
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Draws the control in its highlighted (mouse-over) state; without an override that is the
    ''' normal state.
    ''' </summary>
    Public Overridable Function PaintOverlay() As Bitmap
        Return Paint()
    End Function

    ''' <summary>
    ''' A click at x,y inside the control; returns the control's value for it, -1 for nothing.
    ''' </summary>
    Public Overridable Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Return -1
    End Function

    ''' <summary>
    ''' The button is released over the control; returns -1 when nothing was being dragged.
    ''' </summary>
    Public Overridable Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As Integer
        Return -1
    End Function

    ''' <summary>
    ''' The pointer moves over the control; True when the control changed and needs a repaint.
    ''' </summary>
    Public Overridable Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The value of the current selection, -1 for none.
    ''' </summary>
    Public Overridable Function GetSelect() As Integer
        Return -1
    End Function

    ''' <summary>
    ''' Gives a list control a new list, selection and optional header.
    ''' </summary>
    Public Overridable Sub Refresh(ByVal tListObj As ListClass, ByVal tlistselect As Integer, Optional ByVal theader As String = "")
    End Sub

    ''' <summary>
    ''' Scroll the control's content one step (lists: one row; maps: one hex).
    ''' </summary>
    Public Overridable Sub ShiftUp()
    End Sub
    Public Overridable Sub ShiftDown()
    End Sub
    Public Overridable Sub ShiftLeft()
    End Sub
    Public Overridable Sub ShiftRight()
    End Sub

    ''' <summary>
    ''' Map controls: turns a pixel inside the control into a hex; onmap is False off the map.
    ''' </summary>
    Public Overridable Function ClickMap(ByVal x As Integer, ByVal y As Integer) As Coordinate
        Dim c As New Coordinate
        c.onmap = False
        Return c
    End Function

    ''' <summary>
    ''' Map controls: redraws the single hex cx,cy; the selection mark is drawn at opacity
    ''' counteralpha/255 and the whole hex at alpha/255.
    ''' </summary>
    Public Overridable Sub PaintCoordinate(ByVal g As Graphics, ByVal cx As Integer, ByVal cy As Integer, Optional ByVal counteralpha As Integer = 255, Optional ByVal alpha As Integer = 255)
    End Sub

End Class
