''' <summary>
''' Stand-in for the sound module: this build has no sound device or sound library, so nothing is
''' played. It keeps the state the rest of the program reads and sets: the window sound was
''' started for and the last background track asked for.
''' </summary>
Public Module SoundMod
    ''' <summary>The form sound was started for (InitSound).</summary>
    Public SoundForm As Form
    ''' <summary>The last background track asked for, played or only stored.</summary>
    Public LastSong As String = ""

    ''' <summary>
    ''' Starts sound for the main window. Here it only records the window.
    ''' </summary>
    Public Sub InitSound(ByVal tform As Form)
        SoundForm = tform
    End Sub

    ''' <summary>
    ''' Starts the file as the background track; here it is only kept as the last track asked for
    ''' (nothing is heard in this build).
    ''' </summary>
    Public Sub PlayEventBackground(ByVal filename As String, ByVal tEditObj As EditClass)
        LastSong = filename
    End Sub
End Module
