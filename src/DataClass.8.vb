Imports System.Runtime.Serialization

Partial Public Class DataClass
    Implements ISerializable


#Region "Load Graphics"
    ''' <summary>
    ''' Progress text is written only when a form is passed, and DoEvents after each step lets the
    ''' label repaint while loading blocks the UI thread.
    ''' </summary>
    Public Sub LoadGraphics(ByVal tformref As Form1)
        BitmapStore.FlagForDelete()
        If IsNothing(tformref) = False Then
            tformref.Label1.Text = "Loading Scn Gfx 4/6"
        End If
        Application.DoEvents()
        Dim c As Integer
        ' The counter is the highest index, so 0 still loads one entry and -1 skips the loop.
        If LandscapeTypeCounter > -1 Then
            For c = 0 To LandscapeTypeCounter
                LandscapeTypeObj(c).LoadSprites()
            Next
        End If
        If RoadTypeCounter > -1 Then
            For c = 0 To RoadTypeCounter
                RoadTypeObj(c).LoadSprites()
            Next
        End If
        If IsNothing(tformref) = False Then
            tformref.Label1.Text = "Loading Scn Gfx 5/6"
        End If
        Application.DoEvents()
        If SFTypeCounter > -1 Then
            For c = 0 To SFTypeCounter
                SFTypeObj(c).LoadSprites()
            Next
        End If
        If IsNothing(tformref) = False Then
            tformref.Label1.Text = "Loading Scn Gfx 6/6"
        End If
        Application.DoEvents()

        If RegimeCounter > -1 Then
            For c = 0 To RegimeCounter
                RegimeObj(c).LoadSprites()
            Next
        End If
        If RiverTypeCounter > -1 Then
            For c = 0 To RiverTypeCounter
                RiverTypeObj(c).LoadSprites()
            Next
        End If

        If PeopleCounter > -1 Then
            For c = 0 To PeopleCounter
                PeopleObj(c).LoadSprites()
            Next
        End If

        If HistoricalUnitCounter > -1 Then
            For c = 0 To HistoricalUnitCounter
                HistoricalUnitObj(c).LoadSprites()
            Next
        End If

        ' Bridges have no counter and only index 0 is loaded, so BridgeObj must already hold that
        ' element.
        BridgeObj(0).LoadSprites()
        EventPicLoadSprites()
        ' Deletion runs last so that it sees the state after every category has loaded.
        BitmapStore.DeleteFlaggedBitmaps()
    End Sub

#End Region

#Region "EventPics"

    ''' <summary>
    ''' Only the bitmaps are released; names and the counter stay, so EventPicLoadSprites can load
    ''' them again.
    ''' </summary>
    Public Sub EventPicKill()
        For c = EventPicCounter To 0 Step -1
            BitmapStore.RemoveBitmapNr(EventPicNr(c))
        Next
    End Sub

    Public Sub EventPicReplaceprite(ByVal nr As Integer, ByVal filename As String)
        EventPicName(nr) = filename
        ' ReloadFile gets the current slot and returns the slot to keep from now on.
        EventPicNr(nr) = BitmapStore.ReloadFile(EventPicNr(nr), filename, False, False)
    End Sub

    Public Sub EventPicLoadSprites()
        If EventPicCounter = -1 Then Exit Sub
        For c = 0 To EventPicCounter
            EventPicNr(c) = BitmapStore.AddFile(EventPicName(c), False, False)
        Next

    End Sub

    Public Sub RemoveEventPic(ByVal nr As Integer)
        ' Cards using the removed picture are set to -1 before any renumbering, so they are not
        ' confused with the entry that moves into its index. For example, with counter 3, removing
        ' 1 moves entries 2 and 3 down to 1 and 2, renumbers their cards the same way, and sets
        ' the counter to 2.
        ChangeEventNr(nr, -1)
        BitmapStore.RemoveBitmapNr(EventPicNr(nr))
        If nr < EventPicCounter Then
            For c = nr To EventPicCounter - 1
                EventPicName(c) = EventPicName(c + 1)
                EventPicNr(c) = EventPicNr(c + 1)
                ChangeEventNr(c + 1, c)
            Next
            EventPicCounter -= 1
            ReDim Preserve EventPicName(EventPicCounter)
            ReDim Preserve EventPicNr(EventPicCounter)
        Else
            ' For the last entry the slot is only blanked and the arrays keep their size;
            ' AddEventPic's ReDim reuses it.
            EventPicName(nr) = ""
            EventPicNr(nr) = -1
            EventPicCounter -= 1
        End If
    End Sub

    Public Sub AddEventPic(ByVal filename As String)
        ' New pictures always go at counter + 1, and ReDim Preserve keeps the existing entries.
        EventPicCounter += 1
        ReDim Preserve EventPicName(EventPicCounter)
        ReDim Preserve EventPicNr(EventPicCounter)
        EventPicName(EventPicCounter) = filename
        EventPicNr(EventPicCounter) = BitmapStore.AddFile(filename, False, False)
    End Sub

    Public Sub ChangeEventNr(ByVal oldnr As Integer, ByVal newnr As Integer)
        ' Only action-card references are renumbered; with ActionCardCounter at -1 nothing runs.
        For c = 0 To ActionCardCounter
            If ActionCardObj(c).EventPicNr = oldnr Then
                ActionCardObj(c).EventPicNr = newnr
            End If
        Next
    End Sub


#End Region
End Class
