' Builds and holds the state that all other classes share through one instance. The constructor's
' order matters: AppPath must be set before the mod file is read. The sprite number table is built
' before any sprites are loaded. The blank scenario, the UI state and the helper objects are
' created last, and each helper is handed this instance. Other classes read and replace the public
' fields directly. For example, the first screen swaps Data on a load, and the turn loop swaps
' Data and EditObj on a quit. The integer sprite fields hold the numbers that BitmapStore
' returned, not images.
Imports System.IO

''' <summary>
''' The hub that every class is handed: the scenario (Data), the shared UI state (EditObj), the
''' rule, order, event, combat and AI helpers, the fonts and colours, and the numbers under which
''' BitmapStore keeps the system sprites.
''' </summary>
Public Class GameClass
    Public Enum TheaterEnum
        Ground = 0
        Water = 1
        Air = 2
    End Enum

    ''' <summary>
    ''' The first screen replaces this object when a scenario is loaded, and the turn loop replaces
    ''' it on a quit, so it is read through the hub each time it is needed.
    ''' </summary>
    Public Data As DataClass
    Public EditObj As EditClass
    Public HandyFunctionsObj As HandyFunctionsClass
    Public ProcessingObj As ProcessingClass
    Public EventRelatedObj As EventRelatedClass
    Public CustomBitmapObj As CustomBitmapClass
    Public NewAIObj As NewAIClass
    Public AIObj As AIClass
    Public TempCombat As CombatClass
    Public FormRef As Form
    Public AIThread As System.Threading.Thread
    ''' <summary>
    ''' StartAI in the turn loop sets both flags True before the AI thread starts, and the thread
    ''' clears them when it ends. The turn loop waits until both flags are False.
    ''' </summary>
    Public AIRunning As Boolean
    Public AIThreadRunning As Boolean
    Public EditorBlock As Boolean

    ''' <summary>
    ''' File names are appended to this path directly, with no separator added, as in "editobj.txt",
    ''' "scenarios" and "autosave".
    ''' </summary>
    Public AppPath As String
    ''' <summary>
    ''' A value other than 0 makes Form1 use the first screen's other button style.
    ''' </summary>
    Public ModIntroType As Integer
    ''' <summary>
    ''' The first screen uses this folder only when its length is over 1, so a one-character value
    ''' falls back to the standard scenarios folder.
    ''' </summary>
    Public ModScenarioDir As String

    ''' <summary>
    ''' Used to centre windows and text. For example, a width of 1024 puts the 300-wide main menu at
    ''' x = (1024 - 300) / 2 = 362.
    ''' </summary>
    Public ScreenWidth As Integer
    Public ScreenHeight As Integer
    Public SelectX As Integer
    Public SelectY As Integer
    Public CornerX As Integer
    Public CornerY As Integer

    Public GameFont1 As Font
    Public PridaniaFont3 As Font
    Public BradatroFont1, BradatroFont3, BradatroFont4, BradatroFont5, BradatroFont6, BradatroFont7 As Font
    Public BradatroFont8, BradatroFont8b, BradatroFont8c, BradatroFont9, BradatroFont10, BradatroFont11 As Font
    Public BradatroFont12, BradatroFont13, BradatroFont15, BradatroFont16 As Font
    Public BradatroCol1, BradatroCol2, BradatroCol3 As Color

    'Sprite numbers in BitmapStore
    Public SPRITE64(1, 1, 1, 1, 1, 1) As Integer
    ''' <summary>
    ''' Only indexes 1 to 64 are filled, matching the values 1 to 64 that MakeSprite64 writes into
    ''' SPRITE64, so index 0 stays unused.
    ''' </summary>
    Public FOG(64) As Integer
    Public SHROWD(64) As Integer
    ''' <summary>
    ''' The size grows in LoadSystemSprites to one slot for each consecutively numbered nato file.
    ''' </summary>
    Public NATO(0) As Integer
    Public BORDER(5) As Integer
    Public MAPBORDER(5) As Integer
    Public NOBRIDGE(5) As Integer
    Public ACTIONFRAME, ATTACK0, ATTACK1, ATTACK2, ATTACK3, ATTACK4, ATTACK5, ATTACKAIR, ATTACKAMPH, ATTACKART, ATTACKPARADROP As Integer
    Public BACKGROUND1, BACKGROUND810, BACKBUTTON, BLACKBOX, BLACKOVAL, BLUEOVAL, BROWNOVAL, REDOVAL, ROUNDBALL As Integer
    Public BOTTOMBLACK, BOTTOMGREEN, BOTTOMRED As Integer
    Public BUTTONLEFT, BUTTONLEFT2, BUTTONMARC1, BUTTONMARC1b, BUTTONRIGHT, BUTTONRIGHT2 As Integer
    'Action card backgrounds, kept as bitmaps (the card code draws these fields directly)
    Public CARD1, CARD2, CARD3, CARD4, CARD5 As Bitmap
    Public MINICARD, MINICARDBIG As Integer
    Public DEFAULTCOUNTER, DEFAULTCOUNTERBIG, DEFAULTCOUNTERSMALL As Integer
    Public HEXRASTER, NOHEX, SELECTEDHEX, SHADEDHEX, TARGETHEX, TUTHEX, WHITEHEX As Integer
    Public ICONAP1, ICONEN1, ICONEN2, ICONEX1, ICONEX2, ICONIN1, ICONMO1, ICONMO2, ICONRD1, ICONRD2, ICONSU1 As Integer
    Public LISTBACK, LISTBLOCK, LISTDOWN, LISTUP, SLIDER1, VSLIDER As Integer
    Public MARCBACK1, MARCBACK1b, MARCBACK2, MARCBACK2b, MARCBACK3, MARCBACK3b, MARCBACK4, MARCBACK4b, MARCBOTBAR As Integer
    Public MARCCARD1A, MARCCARD1B, MARCCARD1C, MARCCARD2A, MARCCARD2B, MARCCARD2C, MARCCARD3A, MARCCARD3B, MARCCARD3C As Integer
    Public MARCCARD4A, MARCCARD4B, MARCCARD4C, MARCCARD5A, MARCCARD5B, MARCCARD5C As Integer

    ''' <summary>
    ''' Builds the hub: reads the mod file that DrawMod.ModFile names, sets the fonts and colours,
    ''' loads the system sprites and creates the scenario and every helper object.
    ''' </summary>
    Public Sub New(ByVal tformref As Form)
        FormRef = tformref
        ' Set first, so that DrawMod holds this instance from the start of construction.
        DrawMod.TGame = Me
        AppPath = AppDomain.CurrentDomain.BaseDirectory
        ' Needs AppPath from the line above, because the mod file is looked up in the program
        ' folder.
        ReadModFile()
        SetFontsAndColours()
        LoadSystemSprites()

        ' A blank 25 by 25 scenario. This is what the first screen's Start plays until a file is
        ' loaded, and the turn loop rebuilds the same blank data on a quit.
        Data = New DataClass(25, 25)
        EditObj = New EditClass(AppPath & "editobj.txt")
        ' Created after Data and EditObj, and each helper gets this instance rather than copies of
        ' the fields.
        HandyFunctionsObj = New HandyFunctionsClass(Me)
        ProcessingObj = New ProcessingClass(Me)
        EventRelatedObj = New EventRelatedClass(Me)
        CustomBitmapObj = New CustomBitmapClass(Me)
        NewAIObj = New NewAIClass(Me)
        AIObj = New AIClass(Me)
    End Sub

    ''' <summary>
    ''' The mod file, one value a line: its title (shown by Form1.Startup), the intro type
    ''' (0 = standard first screen) and the folder under the program folder that holds the mod's
    ''' scenarios (empty for the standard folder). Missing lines keep 0 and "".
    ''' </summary>
    Private Sub ReadModFile()
        ' The defaults are set before the existence check, so a missing mod file leaves 0 and "".
        ModIntroType = 0
        ModScenarioDir = ""
        Dim filename As String = AppPath & DrawMod.ModFile
        If Not File.Exists(filename) Then Exit Sub
        Dim sr As StreamReader = File.OpenText(filename)
        ' The first line, the title, is skipped here.
        sr.ReadLine()
        Dim s As String = sr.ReadLine()
        ' Val reads only the leading number, so "2 extra" gives 2, and non-numeric text or an
        ' empty line gives 0.
        If Not IsNothing(s) Then ModIntroType = CInt(Val(s))
        s = sr.ReadLine()
        ' Surrounding spaces are trimmed, so " mods " becomes "mods".
        If Not IsNothing(s) Then ModScenarioDir = Trim(s)
        sr.Close()
    End Sub

    Private Sub SetFontsAndColours()
        ' GraphicsUnit.Pixel makes each size a pixel height, independent of the display's DPI
        ' setting.
        GameFont1 = New Font("Arial", 16, FontStyle.Bold, GraphicsUnit.Pixel)
        PridaniaFont3 = New Font("Times New Roman", 12, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont1 = New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont3 = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont4 = New Font("Arial", 11, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont5 = New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont6 = New Font("Arial", 16, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont7 = New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont8 = New Font("Arial", 20, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont8b = New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont8c = New Font("Arial", 11, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont9 = New Font("Arial", 11, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont10 = New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont11 = New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont12 = New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont13 = New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel)
        BradatroFont15 = New Font("Arial", 9, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroFont16 = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Pixel)
        BradatroCol1 = Color.FromArgb(255, 70, 60, 45)
        BradatroCol2 = Color.FromArgb(255, 30, 25, 20)
        BradatroCol3 = Color.FromArgb(255, 110, 95, 70)
    End Sub

    ''' <summary>
    ''' A system sprite from graphics/systemgraphics/; hex sized ones keep their zoom variants.
    ''' </summary>
    Private Function Sys(ByVal filename As String, Optional ByVal hexsprite As Boolean = False) As Integer
        ' Returns the number that BitmapStore assigns, which the sprite fields keep.
        Return BitmapStore.AddFile("systemgraphics/" & filename, True, hexsprite)
    End Function

    ''' <summary>
    ''' Numbers the 64 patterns of six neighbour bits 1..64 the way the layer sprite slots are
    ''' named: first no bit set, then the six single bits, then the pairs in order, and so on up to
    ''' all six.
    ''' </summary>
    Private Sub MakeSprite64()
        ' The counter passes ByRef through every AddSprite64 call, so the numbering carries on
        ' across the seven bit counts, which give 1 + 6 + 15 + 20 + 15 + 6 + 1 = 64 numbers.
        Dim nr As Integer = 0
        Dim bits As Integer
        ' For example, bits 0 gives no bit set the number 1. Bits 1 gives bit 0 the number 2
        ' through bit 5 the number 7. Bits 2 starts with bits 0 and 1 as 8, and all six bits end
        ' at 64.
        For bits = 0 To 6
            AddSprite64(bits, 0, 0, nr)
        Next
    End Sub

    ''' <summary>
    ''' Numbers, in order, every pattern that adds "left" more bits at positions from "first" on to
    ''' the bits already in mask.
    ''' </summary>
    Private Sub AddSprite64(ByVal left As Integer, ByVal first As Integer, ByVal mask As Integer, ByRef nr As Integer)
        ' Once no bits are left, the pattern in mask is complete and gets the next number.
        If left = 0 Then
            nr = nr + 1
            ' Array index k holds bit k of the mask, so each index is 0 or 1.
            SPRITE64(mask And 1, (mask >> 1) And 1, (mask >> 2) And 1, (mask >> 3) And 1, (mask >> 4) And 1, (mask >> 5) And 1) = nr
            Exit Sub
        End If
        Dim i As Integer
        ' The last start position is 6 - left, which leaves room for the remaining bits. With two
        ' bits left, the first can go no higher than 4, so the second can still take position 5.
        For i = first To 6 - left
            AddSprite64(left - 1, i + 1, mask Or (1 << i), nr)
        Next
    End Sub

    Private Sub LoadSystemSprites()
        Dim i As Integer
        ' Builds the pattern table from counting alone; it reads no files.
        MakeSprite64()
        For i = 1 To 64
            ' Str gives a positive number a leading space, so Trim is needed to make names like
            ' "fog1.bmp" rather than "fog 1.bmp".
            FOG(i) = Sys("fog/fog" & Trim(Str(i)) & ".bmp", True)
            SHROWD(i) = Sys("shrowd/shrowd" & Trim(Str(i)) & ".bmp", True)
        Next
        For i = 0 To 5
            BORDER(i) = Sys("border/border" & Trim(Str(i)) & ".bmp", True)
            MAPBORDER(i) = Sys("border/mapborder" & Trim(Str(i)) & ".bmp", True)
            NOBRIDGE(i) = Sys("bridge/nobridge" & Trim(Str(i)) & ".bmp", True)
        Next
        ' NATO counter symbols: nato0.bmp and every following natoN.bmp that is present.
        i = 0
        ' nato0 is always added, whether or not its file exists. The loop then continues only
        ' while the next number's file exists.
        Do
            ReDim Preserve NATO(i)
            NATO(i) = Sys("nato/nato" & Trim(Str(i)) & ".bmp")
            i = i + 1
        Loop While File.Exists(AppPath & "graphics/systemgraphics/nato/nato" & Trim(Str(i)) & ".bmp")

        ' Hex-sized overlays and attack markers pass True so that they keep their zoom variants.
        ' The interface images from actionframe on load without them.
        HEXRASTER = Sys("hexraster.bmp", True)
        NOHEX = Sys("nohex.bmp", True)
        SELECTEDHEX = Sys("selectedhex.bmp", True)
        SHADEDHEX = Sys("shadedhex.bmp", True)
        TARGETHEX = Sys("targethex.bmp", True)
        TUTHEX = Sys("tuthex.bmp", True)
        WHITEHEX = Sys("whitehex.bmp", True)
        ATTACK0 = Sys("attack0.bmp", True)
        ATTACK1 = Sys("attack1.bmp", True)
        ATTACK2 = Sys("attack2.bmp", True)
        ATTACK3 = Sys("attack3.bmp", True)
        ATTACK4 = Sys("attack4.bmp", True)
        ATTACK5 = Sys("attack5.bmp", True)
        ATTACKAIR = Sys("attackair.bmp", True)
        ATTACKAMPH = Sys("attackamph.bmp", True)
        ATTACKART = Sys("attackart.bmp", True)
        ATTACKPARADROP = Sys("attackparadrop.bmp", True)

        ACTIONFRAME = Sys("actionframe.png")
        BACKGROUND1 = Sys("background1.jpg")
        BACKGROUND810 = Sys("background810.jpg")
        BACKBUTTON = Sys("backbutton.png")
        BLACKBOX = Sys("blackbox.png")
        BLACKOVAL = Sys("blackoval.png")
        BLUEOVAL = Sys("blueoval.png")
        BROWNOVAL = Sys("brownoval.png")
        REDOVAL = Sys("redoval.png")
        ROUNDBALL = Sys("roundball.png")
        BOTTOMBLACK = Sys("bottomblack.png")
        BOTTOMGREEN = Sys("bottomgreen.png")
        BOTTOMRED = Sys("bottomred.png")
        BUTTONLEFT = Sys("buttonleft.png")
        BUTTONLEFT2 = Sys("buttonleft2.png")
        BUTTONRIGHT = Sys("buttonright.png")
        BUTTONRIGHT2 = Sys("buttonright2.png")
        BUTTONMARC1 = Sys("buttonmarc1.png")
        BUTTONMARC1b = Sys("buttonmarc1b.png")
        ' The store number is not kept; only the bitmap fetched with it is held.
        CARD1 = BitmapStore.GetBitmap(Sys("card1.png"))
        CARD2 = BitmapStore.GetBitmap(Sys("card2.png"))
        CARD3 = BitmapStore.GetBitmap(Sys("card3.png"))
        CARD4 = BitmapStore.GetBitmap(Sys("card4.png"))
        CARD5 = BitmapStore.GetBitmap(Sys("card5.png"))
        MINICARD = Sys("minicard.png")
        MINICARDBIG = Sys("minicardbig.png")
        DEFAULTCOUNTER = Sys("defaultcounter.png")
        DEFAULTCOUNTERBIG = Sys("defaultcounterbig.png")
        DEFAULTCOUNTERSMALL = Sys("defaultcountersmall.png")
        ICONAP1 = Sys("iconap1.png")
        ICONEN1 = Sys("iconen1.png")
        ICONEN2 = Sys("iconen2.png")
        ICONEX1 = Sys("iconex1.png")
        ICONEX2 = Sys("iconex2.png")
        ICONIN1 = Sys("iconin1.png")
        ICONMO1 = Sys("iconmo1.png")
        ICONMO2 = Sys("iconmo2.png")
        ICONRD1 = Sys("iconrd1.png")
        ICONRD2 = Sys("iconrd2.png")
        ICONSU1 = Sys("iconsu1.png")
        LISTBACK = Sys("listback.png")
        LISTBLOCK = Sys("listblock.png")
        LISTDOWN = Sys("listdown.png")
        LISTUP = Sys("listup.png")
        SLIDER1 = Sys("slider1.png")
        VSLIDER = Sys("vslider.png")
        MARCBACK1 = Sys("marcback1.png")
        MARCBACK1b = Sys("marcback1b.png")
        MARCBACK2 = Sys("marcback2.png")
        MARCBACK2b = Sys("marcback2b.png")
        MARCBACK3 = Sys("marcback3.png")
        MARCBACK3b = Sys("marcback3b.png")
        MARCBACK4 = Sys("marcback4.png")
        MARCBACK4b = Sys("marcback4b.png")
        MARCBOTBAR = Sys("marcbotbar.png")
        MARCCARD1A = Sys("marccard1a.png")
        MARCCARD1B = Sys("marccard1b.png")
        MARCCARD1C = Sys("marccard1c.png")
        MARCCARD2A = Sys("marccard2a.png")
        MARCCARD2B = Sys("marccard2b.png")
        MARCCARD2C = Sys("marccard2c.png")
        MARCCARD3A = Sys("marccard3a.png")
        MARCCARD3B = Sys("marccard3b.png")
        MARCCARD3C = Sys("marccard3c.png")
        MARCCARD4A = Sys("marccard4a.png")
        MARCCARD4B = Sys("marccard4b.png")
        MARCCARD4C = Sys("marccard4c.png")
        MARCCARD5A = Sys("marccard5a.png")
        MARCCARD5B = Sys("marccard5b.png")
        MARCCARD5C = Sys("marccard5c.png")
    End Sub
End Class
