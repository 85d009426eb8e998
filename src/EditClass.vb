Imports System.IO

''' <summary>
''' The UI state that the screens and the rule code share through GameClass.EditObj: the selected
''' map, unit and order, the working matrices of the move and supply predictions, the AI progress
''' shown on screen, the history replay state and the player's display preferences.
''' </summary>
Public Class EditClass
    ''' <summary>
    ''' Called after a popup screen closes so the window that opened it can refresh itself.
    ''' </summary>
    Public Delegate Sub AfterPopUpRefresh()

    Public MyDelegate As AfterPopUpRefresh

    'preferences read from editobj.txt
    Public Zoom As Integer
    Public HexRasterOn As Boolean
    Public HideUnit As Integer
    Public HideAS As Boolean
    Public SpreadUnit As Boolean
    Public PrefShowFOW As Boolean
    Public IntroSoundOn As Boolean

    'selection and orders
    Public MapSelected As Integer
    Public UnitSelected As Integer
    Public SFSelected As Integer
    Public OrderType As Integer
    Public OrderSubType As Integer
    Public OrderUnit As Integer
    Public OrderTarget As Integer
    Public OrderX As Integer
    Public OrderY As Integer
    Public OrderMap As Integer
    Public TargetX As Integer
    Public TargetY As Integer
    Public TargetMap As Integer
    Public TutX As Integer
    Public TutY As Integer
    Public MouseOverX As Integer
    Public MouseOverY As Integer
    Public ScrollDir As Integer
    Public PencilType As Integer
    Public PencilData1 As Integer
    Public EditOverlay As Bitmap
    Public MiniMap As Bitmap

    'screen and window state
    Public CameFrom As Integer
    Public SetViewMode As Integer
    Public SetViewMode3 As Boolean
    Public PopupValue As Integer
    Public ProdFlap As Boolean
    Public ShowInitialMenu As Boolean
    Public ShownWelcome As Boolean
    Public ShowTransfer As Boolean
    Public BattleTimerActive As Boolean
    Public DoQuit As Boolean
    Public TipButton As Boolean
    Public TipText As String
    Public TipTitle As String
    Public CounterAlpha As Integer
    Public CounterAlpha2 As Integer
    Public LayerSupplyOn As Boolean
    Public LayerSupplyHQ As Integer
    Public HumanPlayer As Integer
    Public FeedBackString As String
    Public TempProdList1 As Integer
    Public TempProdList2 As Integer
    Public TempProdList3 As Integer

    'action cards and areas
    Public HandCard As Integer
    Public DoCardSlot As Integer
    Public AreaSlot As Integer
    Public AreaValue As Integer
    Public AreaX As Integer
    Public AreaY As Integer
    Public AreaMap As Integer

    'events and messages
    Public EventMap As Integer
    Public FromMessage As Integer
    Public MessageStyle As Integer
    Public MessageNote As String
    Public MessageNote2 As String
    Public TempEventWav As String
    Public CampaignRoomBitmap As Integer
    Public CampaignRoomTitle As String
    Public RemoveReinforce(99) As Integer
    Public TempHisUnit As Integer
    Public TransferLostQty As Integer
    Public TransferLostTransports As Integer
    Public TransferLostType As Integer

    'working matrices, one per map
    Public TempValue() As MapMatrix2
    Public TempValue2() As MapMatrix2
    Public TempValue3() As MapMatrix2
    Public TempCameFrom() As MapMatrix2Coordinate
    Public TempSup() As MapMatrix2
    Public TempSupCameFrom() As MapMatrix2Coordinate
    Public TempAttack() As MapMatrix3Boolean
    Public SupplyPath As CoordList
    Public TempCoordList As CoordList
    Public TempUnitList As UnitList

    'AI
    Public AIMoving As Boolean
    Public AIProgressMax As Integer
    Public AIProgressNow As Integer
    Public TempAIString As String
    Public TempAIRegime As Integer
    Public TempAIGroup As Integer
    Public TempAIInitialized As Boolean
    Public TempAIWatch As Boolean
    Public tempgroup() As Integer
    Public tempfall() As Integer
    Public tempdef() As Integer
    Public tempatt() As Integer
    Public tempfollow() As Integer
    Public tempstyle() As Integer
    Public templeft() As Integer
    Public tempright() As Integer

    'history replay
    Public HisOwner() As MapMatrix2
    Public HisSFType() As MapMatrix2
    Public HisForce() As MapMatrix2
    Public HisHis() As MapMatrix2
    Public HisDepth() As MapMatrix2
    Public HisHotX As Integer
    Public HisHotY As Integer
    Public HisHotMap As Integer
    Public HisAttackType As Integer
    Public HisNeighbour As Neighbours
    Public HisInfoString As String
    Public HisRegimeWon As Integer
    Public HisLossCounter As Integer
    Public HisLossAttReg As Integer
    Public HisLossDefReg As Integer
    Public HisLossAttacker() As Integer
    Public HisLossDEAD() As Integer
    Public HisLossOK() As Integer
    Public HisLossSFType() As Integer
    Public LastHistoryStep As Integer

    ''' <summary>
    ''' Starts with nothing selected and reads the player's preferences from the settings file,
    ''' one value a line: Zoom, HexRasterOn, HideUnit, HideAS, SpreadUnit, PrefShowFOW, IntroSoundOn.
    ''' </summary>
    Public Sub New(ByVal filename As String)
        MapSelected = 0
        UnitSelected = -1
        SFSelected = -1
        OrderType = 0
        OrderSubType = 0
        OrderUnit = -1
        OrderTarget = -1
        OrderX = -1
        OrderY = -1
        OrderMap = -1
        TargetX = -1
        TargetY = -1
        TargetMap = -1
        TutX = -1
        TutY = -1
        MouseOverX = -1
        MouseOverY = -1
        PencilType = -1
        PencilData1 = -1
        CameFrom = -1
        HandCard = -1
        DoCardSlot = -1
        AreaSlot = -1
        AreaValue = -1
        AreaX = -1
        AreaY = -1
        AreaMap = -1
        EventMap = 0
        FromMessage = -1
        TempHisUnit = -1
        TransferLostType = -1
        LayerSupplyHQ = -1
        HumanPlayer = -1
        CounterAlpha = 255
        CounterAlpha2 = 0
        TempAIRegime = -1
        TempAIGroup = -1
        HisHotX = -1
        HisHotY = -1
        HisHotMap = -1
        HisRegimeWon = -1
        HisLossCounter = -1
        HisLossAttReg = -1
        HisLossDefReg = -1
        LastHistoryStep = -1
        CampaignRoomBitmap = -1
        TipText = ""
        TipTitle = ""
        FeedBackString = ""
        TempAIString = ""
        HisInfoString = ""
        MessageNote = ""
        MessageNote2 = ""
        TempEventWav = ""
        CampaignRoomTitle = ""
        TempCoordList = New CoordList
        TempUnitList = New UnitList
        ' One empty slot per map of the current scenario; the matrices are made when first needed.
        Dim maps As Integer = 0
        If Not IsNothing(DrawMod.TGame) AndAlso Not IsNothing(DrawMod.TGame.Data) Then maps = DrawMod.TGame.Data.MapCounter
        ReDim TempValue(maps)
        ReDim TempValue2(maps)
        ReDim TempValue3(maps)
        ReDim TempCameFrom(maps)
        ReDim TempSup(maps)
        ReDim TempSupCameFrom(maps)
        ReDim TempAttack(maps)
        ReDim HisOwner(maps)
        ReDim HisSFType(maps)
        ReDim HisForce(maps)
        ReDim HisHis(maps)
        ReDim HisDepth(maps)
        MyDelegate = AddressOf NoRefresh

        Zoom = 0
        HexRasterOn = False
        ' DrawHex draws the units only when HideUnit is above 0 (1 counters, 2 NATO symbols).
        HideUnit = 1
        HideAS = False
        SpreadUnit = True
        PrefShowFOW = True
        IntroSoundOn = True
        If File.Exists(filename) Then
            Dim sr As StreamReader = File.OpenText(filename)
            Zoom = CInt(Val(sr.ReadLine()))
            HexRasterOn = ReadBool(sr.ReadLine(), HexRasterOn)
            HideUnit = CInt(Val(sr.ReadLine()))
            HideAS = ReadBool(sr.ReadLine(), HideAS)
            SpreadUnit = ReadBool(sr.ReadLine(), SpreadUnit)
            PrefShowFOW = ReadBool(sr.ReadLine(), PrefShowFOW)
            IntroSoundOn = ReadBool(sr.ReadLine(), IntroSoundOn)
            sr.Close()
        End If
    End Sub

    ''' <summary>
    ''' Writes the preferences back to the settings file in the order the constructor reads them,
    ''' flags as 1/0.
    ''' </summary>
    Public Sub SavePrefs(ByVal filename As String)
        Dim sw As StreamWriter = File.CreateText(filename)
        sw.WriteLine(Trim(Str(Zoom)))
        sw.WriteLine(IIf(HexRasterOn, "1", "0"))
        sw.WriteLine(Trim(Str(HideUnit)))
        sw.WriteLine(IIf(HideAS, "1", "0"))
        sw.WriteLine(IIf(SpreadUnit, "1", "0"))
        sw.WriteLine(IIf(PrefShowFOW, "1", "0"))
        sw.WriteLine(IIf(IntroSoundOn, "1", "0"))
        sw.Close()
    End Sub

    ''' <summary>
    ''' Reads 1/0 or True/False; an absent line keeps the default.
    ''' </summary>
    Private Function ReadBool(ByVal s As String, ByVal def As Boolean) As Boolean
        If IsNothing(s) Then Return def
        s = Trim(s)
        If s = "" Then Return def
        If LCase(s) = "true" Then Return True
        If LCase(s) = "false" Then Return False
        Return Val(s) <> 0
    End Function

    ''' <summary>
    ''' What MyDelegate calls until a window sets its own refresh.
    ''' </summary>
    Private Sub NoRefresh()
    End Sub
End Class
