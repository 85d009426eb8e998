Imports System.IO

' The tests share the game's global state (DrawMod.TGame, BitmapStore), so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds the game the way Form1.FinishUp does once the licence check has let it go on, and the
''' small scenarios the tests play on, with DataClass's own methods.
''' </summary>
Module TestGame
    Public Function Start() As GameClass
        DrawMod.ModFile = "defaultmod.txt"
        Dim form As New System.Windows.Forms.Form()
        Dim game As New GameClass(form)
        DrawMod.DPIx = 96
        DrawMod.DPIy = 96
        game.EditorBlock = True
        game.EditObj.ShownWelcome = False
        game.FormRef = form
        DrawMod.TGame = game
        game.ScreenWidth = 1280
        game.ScreenHeight = 1024
        SoundMod.InitSound(form)
        Return game
    End Function

    ''' <summary>
    ''' Two regimes at war on a 10 by 10 map of plain land, one infantry type, and one unit of 10
    ''' infantry for each regime: regime 0 at 2,2 and regime 1 at 3,2 (its neighbour).
    ''' </summary>
    Public Function TwoRegimes() As GameClass
        Dim game As GameClass = Start()
        Dim data As New DataClass(9, 9)
        game.Data = data
        data.AddRegime()
        data.RegimeObj(0).Name = "Blue"
        data.RegimeObj(1).Name = "Red"
        data.RegimeObj(0).RegimeRel(1) = 0
        data.RegimeObj(1).RegimeRel(0) = 0
        Dim x, y As Integer
        For x = 0 To 9
            For y = 0 To 9
                data.MapObj(0).HexObj(x, y).LandscapeType = 0
                data.MapObj(0).HexObj(x, y).Regime = If(x < 3, 0, 1)
            Next
        Next
        data.AddSFType()
        With data.SFTypeObj(0)
            .Name = "Infantry"
            .Theater = 0
            .MoveType = 0
            .Attacks = 1
            .AttackPower(0) = 20
            .AttackPowerDef(0) = 20
            .HitPoints(0) = 20
            .HitPointsDef(0) = 20
            .PowerPts = 1
            .Weight = 1
        End With
        AddInfantry(data, 2, 2, 0, 10)
        AddInfantry(data, 3, 2, 1, 10)
        Return game
    End Function

    Public Function AddInfantry(ByVal data As DataClass, ByVal x As Integer, ByVal y As Integer, ByVal regime As Integer, ByVal qty As Integer) As Integer
        Dim unr As Integer = data.AddUnit(x, y, 0)
        data.UnitObj(unr).Regime = regime
        data.UnitObj(unr).Name = "Unit " & unr
        Dim sf As Integer = data.AddSF(unr)
        data.SFObj(sf).Type = 0
        data.SFObj(sf).Qty = qty
        data.SFObj(sf).Rdn = 100
        data.SFObj(sf).Mor = 100
        data.SFObj(sf).Xp = 50
        data.SFObj(sf).Ap = 100
        Return unr
    End Function

    ''' <summary>A predefined (template) unit of qty infantry, off the map, with PreDef nr.</summary>
    Public Function AddTemplate(ByVal data As DataClass, ByVal nr As Integer, ByVal qty As Integer) As Integer
        Dim unr As Integer = AddInfantry(data, -1, -1, -1, qty)
        data.UnitObj(unr).PreDef = nr
        data.UnitObj(unr).Name = "Template"
        Return unr
    End Function

    Public Function TempFile(ByVal name As String) As String
        Return Path.Combine(Path.GetTempPath(), "wa1test_" & name)
    End Function
End Module
