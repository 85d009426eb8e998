''' <summary>
''' The game's rule helpers, part A: hex geometry, movement and supply reach, recon and zone of
''' control, supply amounts, regime relations and the HQ chain. Part B (HandyFunctionsClass.2.vb)
''' holds the unit, troop, power, staff, production, history and message helpers.
''' Hexes lie in columns; odd columns sit half a hex lower. Directions 1 to 6 run clockwise from
''' north: 1 N, 2 NE, 3 SE, 4 S, 5 SW, 6 NW. Hex side i - 1 (RoadType, RiverType, Bridge) is the
''' side towards direction i.
''' </summary>
Partial Public Class HandyFunctionsClass
    Private game As GameClass

    Public Sub New(ByRef tgame As GameClass)
        game = tgame
    End Sub

    '##################################################################################################
    ' Hex geometry
    '##################################################################################################

    ''' <summary>
    ''' The hex next to (x, y) in direction 1 to 6 on the same map. On a looping map the columns
    ''' wrap around. Off the map the result has onmap False and x = y = 0.
    ''' </summary>
    Public Function HexNeighbourSameMap(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal direction As Integer) As Coordinate
        Dim c As New Coordinate
        Dim nx, ny As Integer
        Dim odd As Boolean
        c.map = map
        c.onmap = False
        odd = (x Mod 2) <> 0
        nx = x
        ny = y
        Select Case direction
            Case 1
                ny = y - 1
            Case 2
                nx = x + 1
                If Not odd Then ny = y - 1
            Case 3
                nx = x + 1
                If odd Then ny = y + 1
            Case 4
                ny = y + 1
            Case 5
                nx = x - 1
                If odd Then ny = y + 1
            Case 6
                nx = x - 1
                If Not odd Then ny = y - 1
            Case Else
                Return c
        End Select
        If game.Data.MapObj(map).MapLoop Then
            If nx < 0 Then nx = game.Data.MapObj(map).MapWidth
            If nx > game.Data.MapObj(map).MapWidth Then nx = 0
        End If
        If nx < 0 Or ny < 0 Or nx > game.Data.MapObj(map).MapWidth Or ny > game.Data.MapObj(map).MapHeight Then Return c
        c.x = nx
        c.y = ny
        c.onmap = True
        Return c
    End Function

    ''' <summary>
    ''' The hex next to (x, y) in direction 1 to 6, see HexNeighbourSameMap.
    ''' </summary>
    Public Function HexNeighbour(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal direction As Integer) As Coordinate
        Return HexNeighbourSameMap(x, y, map, direction)
    End Function

    ''' <summary>
    ''' Distance in hex steps. Hexes on different maps, and distances above maxdistance, give
    ''' maxdistance + 1.
    ''' </summary>
    Public Function Distance(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, ByVal maxdistance As Integer) As Integer
        Dim d, d2, w As Integer
        If map1 <> map2 Then Return maxdistance + 1
        d = CubeDistance(x1, y1, x2, y2)
        If game.Data.MapObj(map1).MapLoop Then
            w = game.Data.MapObj(map1).MapWidth + 1
            d2 = CubeDistance(x1, y1, x2 + w, y2)
            If d2 < d Then d = d2
            d2 = CubeDistance(x1, y1, x2 - w, y2)
            If d2 < d Then d = d2
        End If
        If d > maxdistance Then d = maxdistance + 1
        Return d
    End Function

    Private Function CubeDistance(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Dim z1, z2, dx, dz, dy As Integer
        z1 = y1 - (x1 - (x1 And 1)) \ 2
        z2 = y2 - (x2 - (x2 And 1)) \ 2
        dx = x2 - x1
        dz = z2 - z1
        dy = -dx - dz
        Return Math.Max(Math.Abs(dx), Math.Max(Math.Abs(dy), Math.Abs(dz)))
    End Function

    ''' <summary>
    ''' The direction (1 to 6) from hex 1 to hex 2. For hexes that are not neighbours it is the
    ''' direction of the first step towards hex 2; the same hex gives 0.
    ''' </summary>
    Public Function HexFacing(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        Dim d, dist, best, bestdist As Integer
        Dim c As Coordinate
        If x1 = x2 And y1 = y2 Then Return 0
        best = 0
        bestdist = 99999
        For d = 1 To 6
            c = HexNeighbourSameMap(x1, y1, map1, d)
            If c.onmap Then
                If c.x = x2 And c.y = y2 Then Return d
                dist = Distance(c.x, c.y, map1, x2, y2, map1, 99999)
                If dist < bestdist Then
                    bestdist = dist
                    best = d
                End If
            End If
        Next
        Return best
    End Function

    ''' <summary>
    ''' Moves the view so (x, y) of the selected map sits in the middle of the map window, and
    ''' selects that hex.
    ''' </summary>
    Public Sub CenterOnXY(ByVal x As Integer, ByVal y As Integer)
        Dim hw, hh As Single
        Dim wdth, hgt, m As Integer
        m = game.EditObj.MapSelected
        If game.EditObj.Zoom = -1 Then
            hw = 26.5
            hh = 24
        Else
            hw = 53 * (game.EditObj.Zoom + 1)
            hh = 48 * (game.EditObj.Zoom + 1)
        End If
        wdth = CInt(Int((game.ScreenWidth - 250) / hw))
        hgt = CInt(Int((game.ScreenHeight - 230) / hh))
        game.SelectX = x
        game.SelectY = y
        game.CornerX = x - wdth \ 2
        game.CornerY = y - hgt \ 2
        If game.Data.MapObj(m).MapLoop Then
            If game.CornerX < 0 Then game.CornerX = game.Data.MapObj(m).MapWidth + game.CornerX + 1
        Else
            If game.CornerX > game.Data.MapObj(m).MapWidth - wdth + 1 Then game.CornerX = game.Data.MapObj(m).MapWidth - wdth + 1
            If game.CornerX < 0 Then game.CornerX = 0
        End If
        If game.CornerY > game.Data.MapObj(m).MapHeight - hgt + 1 Then game.CornerY = game.Data.MapObj(m).MapHeight - hgt + 1
        If game.CornerY < 0 Then game.CornerY = 0
    End Sub

    ''' <summary>
    ''' Centres the view on the selected hex (SelectX, SelectY).
    ''' </summary>
    Public Sub SetcornerXY2()
        CenterOnXY(game.SelectX, game.SelectY)
    End Sub

    '##################################################################################################
    ' Hex information
    '##################################################################################################

    ''' <summary>
    ''' True when the hex has a location whose type is an airfield.
    ''' </summary>
    Public Function IsHexAirfield(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim loc As Integer = game.Data.MapObj(map).HexObj(x, y).Location
        If loc = -1 Then Return False
        Return game.Data.LocTypeObj(game.Data.LocObj(loc).Type).IsAirfield
    End Function

    ''' <summary>
    ''' True when the hex has a location whose type is a port.
    ''' </summary>
    Public Function IsHexPort(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim loc As Integer = game.Data.MapObj(map).HexObj(x, y).Location
        If loc = -1 Then Return False
        Return game.Data.LocTypeObj(game.Data.LocObj(loc).Type).IsPort
    End Function

    ''' <summary>
    ''' True when a neighbour of the hex has a sea landscape.
    ''' </summary>
    Public Function IsHexNextToSea(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim d As Integer
        Dim c As Coordinate
        For d = 1 To 6
            c = HexNeighbourSameMap(x, y, map, d)
            If c.onmap Then
                If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(c.x, c.y).LandscapeType).IsSea Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when hex (x, y) of map 0 lies in area areanr (AreaObj): its AreaCode in the area's slot
    ''' equals the area's code.
    ''' </summary>
    Public Function IsHexArea(ByVal x As Integer, ByVal y As Integer, ByVal areanr As Integer) As Boolean
        If areanr < 0 Or areanr > game.Data.AreaCounter Then Return False
        If game.Data.AreaObj(areanr).Slot < 0 Or game.Data.AreaObj(areanr).Slot > UBound(game.Data.MapObj(0).HexObj(x, y).AreaCode) Then Return False
        Return game.Data.MapObj(0).HexObj(x, y).AreaCode(game.Data.AreaObj(areanr).Slot) = game.Data.AreaObj(areanr).Code
    End Function

    ''' <summary>
    ''' True when any side of the hex has a bridge.
    ''' </summary>
    Public Function HasHexBridge(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim i As Integer
        For i = 0 To 5
            If game.Data.MapObj(map).HexObj(x, y).Bridge(i) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when any side of the hex has a road.
    ''' </summary>
    Public Function HasHexRoad(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim i As Integer
        For i = 0 To 5
            If game.Data.MapObj(map).HexObj(x, y).RoadType(i) > -1 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The index in AreaObj of the area with this ID, or -1.
    ''' </summary>
    Public Function GetAreaByID(ByVal id As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.AreaCounter
            If game.Data.AreaObj(i).ID = id Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The name of the area that uses AreaCode slot slotnr with this code, or "".
    ''' </summary>
    Public Function GetAreaName(ByVal slotnr As Integer, ByVal code As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.AreaCounter
            If game.Data.AreaObj(i).Slot = slotnr And game.Data.AreaObj(i).Code = code Then Return game.Data.AreaObj(i).Name
        Next
        Return ""
    End Function

    ''' <summary>
    ''' A name for the hex: its own name, else its location's name, else the name of the first area
    ''' it lies in, else "x,y".
    ''' </summary>
    Public Function GetHexName(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As String
        Dim i As Integer
        If x < 0 Or y < 0 Or map < 0 Or map > game.Data.MapCounter Then Return ""
        If x > game.Data.MapObj(map).MapWidth Or y > game.Data.MapObj(map).MapHeight Then Return ""
        If Len(game.Data.MapObj(map).HexObj(x, y).Name) > 0 Then Return game.Data.MapObj(map).HexObj(x, y).Name
        If game.Data.MapObj(map).HexObj(x, y).Location > -1 Then
            If Len(game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).Name) > 0 Then Return game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).Name
        End If
        For i = 0 To game.Data.AreaCounter
            If game.Data.AreaObj(i).Slot > -1 And game.Data.AreaObj(i).Slot <= UBound(game.Data.MapObj(map).HexObj(x, y).AreaCode) Then
                If game.Data.MapObj(map).HexObj(x, y).AreaCode(game.Data.AreaObj(i).Slot) = game.Data.AreaObj(i).Code And Len(game.Data.AreaObj(i).Name) > 0 Then Return game.Data.AreaObj(i).Name
            End If
        Next
        Return Trim(Str(x)) & "," & Trim(Str(y))
    End Function

    '##################################################################################################
    ' Regime relations (RegimeRel: 0 war, 1 peace, 2 alliance)
    '##################################################################################################

    ''' <summary>
    ''' True when both regimes exist and are the same or allied. With countuber a regime and its
    ''' UberRegime (or two regimes under the same UberRegime) also count as allied.
    ''' </summary>
    Public Function IsAlliedOrSelf(ByVal reg1 As Integer, ByVal reg2 As Integer, Optional ByVal countuber As Boolean = False) As Boolean
        If reg1 < 0 Or reg2 < 0 Then Return False
        If reg1 > game.Data.RegimeCounter Or reg2 > game.Data.RegimeCounter Then Return False
        If reg1 = reg2 Then Return True
        If game.Data.RegimeObj(reg1).RegimeRel(reg2) = 2 Then Return True
        If countuber Then
            If game.Data.RegimeObj(reg1).UberRegime = reg2 Or game.Data.RegimeObj(reg2).UberRegime = reg1 Then Return True
            If game.Data.RegimeObj(reg1).UberRegime > -1 And game.Data.RegimeObj(reg1).UberRegime = game.Data.RegimeObj(reg2).UberRegime Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' True when both regimes exist, differ and are at war.
    ''' </summary>
    Public Function IsHostileNotSelf(ByVal reg1 As Integer, ByVal reg2 As Integer) As Boolean
        If reg1 < 0 Or reg2 < 0 Then Return False
        If reg1 > game.Data.RegimeCounter Or reg2 > game.Data.RegimeCounter Then Return False
        If reg1 = reg2 Then Return False
        Return game.Data.RegimeObj(reg1).RegimeRel(reg2) = 0
    End Function

    ''' <summary>
    ''' True when both regimes exist, differ and are not allied, so peace counts as hostile too.
    ''' </summary>
    Public Function IsHostileNotSelf2(ByVal reg1 As Integer, ByVal reg2 As Integer) As Boolean
        If reg1 < 0 Or reg2 < 0 Then Return False
        If reg1 > game.Data.RegimeCounter Or reg2 > game.Data.RegimeCounter Then Return False
        If reg1 = reg2 Then Return False
        Return game.Data.RegimeObj(reg1).RegimeRel(reg2) <> 2
    End Function

    ''' <summary>
    ''' True when both regimes exist, differ and are at peace.
    ''' </summary>
    Public Function IsNeutral(ByVal reg1 As Integer, ByVal reg2 As Integer) As Boolean
        If reg1 < 0 Or reg2 < 0 Then Return False
        If reg1 > game.Data.RegimeCounter Or reg2 > game.Data.RegimeCounter Then Return False
        If reg1 = reg2 Then Return False
        Return game.Data.RegimeObj(reg1).RegimeRel(reg2) = 1
    End Function

    ''' <summary>
    ''' True when the regime sleeps.
    ''' </summary>
    Public Function IsSleeping(ByVal regnr As Integer) As Boolean
        If regnr < 0 Or regnr > game.Data.RegimeCounter Then Return False
        Return game.Data.RegimeObj(regnr).Sleep
    End Function

    ''' <summary>
    ''' The AI's view of a sleeping regime: it sleeps, unless RuleVar(263) tells the AI to take
    ''' sleeping regimes seriously.
    ''' </summary>
    Public Function IsASleep(ByVal regnr As Integer) As Boolean
        If game.Data.RuleVar(263) = 1 Then Return False
        Return IsSleeping(regnr)
    End Function

    '##################################################################################################
    ' Subformation lookups
    '##################################################################################################

    ''' <summary>
    ''' The lowest Ap of the unit's subformations. Air subformations count only with includeair or
    ''' when the unit has nothing else. 0 when the unit has no subformations.
    ''' </summary>
    Public Function GetLowestAp(ByVal unr As Integer, ByVal includeair As Boolean) As Integer
        Dim i, sf, lowest As Integer
        lowest = 99999
        If Not includeair And Not HasGroundOrNavy(unr) Then includeair = True
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If includeair Or game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater <> 2 Then
                If game.Data.SFObj(sf).Ap < lowest Then lowest = game.Data.SFObj(sf).Ap
            End If
        Next
        If lowest = 99999 Then lowest = 0
        Return lowest
    End Function

    Private Function HasGroundOrNavy(ByVal unr As Integer) As Boolean
        Dim i As Integer
        For i = 0 To game.Data.UnitObj(unr).SFCount
            If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).Theater <> 2 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The lowest Ap of the unit's air (theater 2) subformations, 0 when it has none.
    ''' </summary>
    Public Function GetLowestAirAp(ByVal unr As Integer) As Integer
        Dim i, sf, lowest As Integer
        lowest = 99999
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater = 2 Then
                If game.Data.SFObj(sf).Ap < lowest Then lowest = game.Data.SFObj(sf).Ap
            End If
        Next
        If lowest = 99999 Then lowest = 0
        Return lowest
    End Function

    ''' <summary>
    ''' The lowest readiness of the unit's air subformations (of all its subformations when aironly
    ''' is False), 0 when none count.
    ''' </summary>
    Public Function GetLowestAirRdn(ByVal unr As Integer, ByVal aironly As Boolean) As Integer
        Dim i, sf, lowest As Integer
        lowest = 99999
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If Not aironly Or game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater = 2 Then
                If game.Data.SFObj(sf).Rdn < lowest Then lowest = game.Data.SFObj(sf).Rdn
            End If
        Next
        If lowest = 99999 Then lowest = 0
        Return lowest
    End Function

    ''' <summary>
    ''' The lowest Ap of the unit's land subformations that can fire artillery at range or more,
    ''' 0 when it has none.
    ''' </summary>
    Public Function GetLowestlandartAp(ByVal unr As Integer, ByVal range As Integer) As Integer
        Dim i, sf, tp, lowest As Integer
        lowest = 99999
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = 0 And game.Data.SFTypeObj(tp).ArtRange > 0 And game.Data.SFTypeObj(tp).ArtRange >= range Then
                If game.Data.SFObj(sf).Ap < lowest Then lowest = game.Data.SFObj(sf).Ap
            End If
        Next
        If lowest = 99999 Then lowest = 0
        Return lowest
    End Function

    ''' <summary>
    ''' The longest artillery range among the unit's subformations of this theater (-1 = any
    ''' theater); 0 when it has no artillery.
    ''' </summary>
    Public Function GetMaxArtRange(ByVal unr As Integer, ByVal theater As Integer) As Integer
        Dim i, tp, best As Integer
        best = 0
        For i = 0 To game.Data.UnitObj(unr).SFCount
            tp = game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type
            If theater = -1 Or game.Data.SFTypeObj(tp).Theater = theater Then
                If game.Data.SFTypeObj(tp).ArtRange > best Then best = game.Data.SFTypeObj(tp).ArtRange
            End If
        Next
        Return best
    End Function

    ''' <summary>
    ''' True when the unit has land artillery with Ap left whose range reaches target from the
    ''' unit's hex, and the target hex holds units of a regime at war with the unit's. HQs only
    ''' fire when hqallowed is True.
    ''' </summary>
    Public Function CanDoArtAttack(ByVal unr As Integer, ByVal target As Coordinate, ByVal hqallowed As Boolean) As Boolean
        Dim i, sf, tp, dist, u As Integer
        Dim enemy As Boolean
        If target.onmap = False Then Return False
        If game.Data.UnitObj(unr).IsHQ And Not hqallowed Then Return False
        For i = 0 To game.Data.MapObj(target.map).HexObj(target.x, target.y).UnitCounter
            u = game.Data.MapObj(target.map).HexObj(target.x, target.y).UnitList(i)
            If IsHostileNotSelf(game.Data.UnitObj(unr).Regime, game.Data.UnitObj(u).Regime) Then enemy = True
        Next
        If Not enemy Then Return False
        If game.Data.UnitObj(unr).X > -1 Then
            dist = Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, target.x, target.y, target.map, 99)
        Else
            dist = 1
        End If
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = 0 And game.Data.SFTypeObj(tp).ArtRange > 0 Then
                If game.Data.SFTypeObj(tp).ArtRange >= dist And game.Data.SFObj(sf).Ap > 0 Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The move type a subformation moves with: its own MoveType when set (above -1), else its
    ''' type's.
    ''' </summary>
    Private Function SFMoveType(ByVal sfnr As Integer) As Integer
        If game.Data.SFObj(sfnr).MoveType > -1 Then Return game.Data.SFObj(sfnr).MoveType
        Return game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).MoveType
    End Function

    ''' <summary>
    ''' The subformation that sets the unit's move type (the slowest over the landscape of
    ''' RuleVar(38)) in y, and its type's symbol sprite as logo in x. With userecon a unit of
    ''' another, not allied regime seen below recon level 2 (recon.x) gives -1 for both.
    ''' </summary>
    Public Function GetMoveTypeLogo(ByVal unr As Integer, ByVal recon As Coordinate, ByVal userecon As Boolean) As Coordinate
        Dim c As New Coordinate
        Dim i, sf, cost, bestcost, lt As Integer
        c.x = -1
        c.y = -1
        If userecon And recon.x < 2 Then
            If Not IsAlliedOrSelf(game.Data.UnitObj(unr).Regime, game.Data.Turn, False) Then Return c
        End If
        lt = CInt(game.Data.RuleVar(38))
        bestcost = -1
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            cost = game.Data.LandscapeTypeObj(lt).MoveCost(SFMoveType(sf))
            If cost > bestcost Then
                bestcost = cost
                c.y = sf
                c.x = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).SymbolSpriteID
            End If
        Next
        Return c
    End Function

    ''' <summary>
    ''' The subformation type of the unit that moves slowest over the landscape of RuleVar(38),
    ''' or -1. theater -1 takes every theater; skipair leaves air types out.
    ''' </summary>
    Public Function GetLowestSpeed(ByVal unr As Integer, ByVal theater As Integer, ByVal skipair As Boolean) As Integer
        Dim i, tp, cost, best, bestcost, lt As Integer
        best = -1
        bestcost = -1
        lt = CInt(game.Data.RuleVar(38))
        For i = 0 To game.Data.UnitObj(unr).SFCount
            tp = game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type
            If (theater = -1 Or game.Data.SFTypeObj(tp).Theater = theater) And Not (skipair And game.Data.SFTypeObj(tp).Theater = 2) Then
                cost = game.Data.LandscapeTypeObj(lt).MoveCost(SFMoveType(game.Data.UnitObj(unr).SFList(i)))
                If cost > bestcost Then
                    bestcost = cost
                    best = tp
                End If
            End If
        Next
        Return best
    End Function

    ''' <summary>
    ''' The subformation type of the unit that moves slowest on road type 0, or -1. theater -1
    ''' takes every theater.
    ''' </summary>
    Public Function GetLowestSpeedOnRoad(ByVal unr As Integer, ByVal theater As Integer) As Integer
        Dim i, tp, cost, best, bestcost As Integer
        best = -1
        bestcost = -1
        For i = 0 To game.Data.UnitObj(unr).SFCount
            tp = game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type
            If theater = -1 Or game.Data.SFTypeObj(tp).Theater = theater Then
                cost = game.Data.RoadTypeObj(0).MoveCostOverrule(SFMoveType(game.Data.UnitObj(unr).SFList(i)))
                If cost > bestcost Then
                    bestcost = cost
                    best = tp
                End If
            End If
        Next
        Return best
    End Function

    ''' <summary>
    ''' True when the unit has subformations and every one counted by GetLowestAp has Ap left.
    ''' </summary>
    Public Function CanUnitMove2(ByVal unr As Integer) As Boolean
        If game.Data.UnitObj(unr).SFCount = -1 Then Return False
        Return GetLowestAp(unr, False) > 0
    End Function

    ''' <summary>
    ''' The unit's blow points: the engineer points of its subformations, scaled by readiness.
    ''' </summary>
    Public Function GetBlowBridgePts(ByVal unr As Integer) As Single
        Dim i, sf As Integer
        Dim pts As Single
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            pts += game.Data.SFObj(sf).EP * (game.Data.SFObj(sf).Rdn / 100)
        Next
        Return pts
    End Function

    '##################################################################################################
    ' HQ chain
    '##################################################################################################

    ''' <summary>
    ''' True when unr is hq itself or hq is somewhere above unr in the chain of command.
    ''' </summary>
    Public Function IsUnitInHQChain(ByVal unr As Integer, ByVal hq As Integer) As Boolean
        Dim h, steps As Integer
        If unr < 0 Or hq < 0 Then Return False
        If unr = hq Then Return True
        h = game.Data.UnitObj(unr).HQ
        Do While h > -1 And steps <= game.Data.UnitCounter
            If h = hq Then Return True
            h = game.Data.UnitObj(h).HQ
            steps += 1
        Loop
        Return False
    End Function

    ''' <summary>
    ''' How many HQ levels are above the HQ: 0 for a top HQ.
    ''' </summary>
    Public Function HowmanyHQsAbove(ByVal unr As Integer) As Integer
        Dim h, n As Integer
        h = game.Data.UnitObj(unr).HQ
        Do While h > -1 And n <= game.Data.UnitCounter
            n += 1
            h = game.Data.UnitObj(h).HQ
        Loop
        Return n
    End Function

    ''' <summary>
    ''' How many HQ levels are below the HQ: 0 when no HQ reports to it.
    ''' </summary>
    Public Function HowmanyHQsBelow(ByVal unr As Integer) As Integer
        Return HQDepthBelow(unr, 0)
    End Function

    Private Function HQDepthBelow(ByVal unr As Integer, ByVal depth As Integer) As Integer
        Dim i, best, d As Integer
        If depth > game.Data.UnitCounter Then Return 0
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).HQ = unr And game.Data.UnitObj(i).IsHQ And i <> unr Then
                d = 1 + HQDepthBelow(i, depth + 1)
                If d > best Then best = d
            End If
        Next
        Return best
    End Function

    ''' <summary>
    ''' The HQ power percentage the unit gets from its own HQ, see Gethqpowifhqis.
    ''' </summary>
    Public Function Gethqpow(ByVal unr As Integer, ByVal usetemp As Boolean) As Integer
        Return Gethqpowifhqis(unr, game.Data.UnitObj(unr).HQ, usetemp)
    End Function

    ''' <summary>
    ''' The HQ power percentage the unit would get with hq as its HQ: 100 up to RuleVar(73) hexes
    ''' away, then RuleVar(74) less for every further hex, not below 0. No HQ, or one off the map or
    ''' on another map, gives 0. With usetemp the AI's planned positions (TempX, TempY) are used
    ''' where set.
    ''' </summary>
    Public Function Gethqpowifhqis(ByVal unr As Integer, ByVal hq As Integer, ByVal usetemp As Boolean) As Integer
        Dim ux, uy, hx, hy, dist, pow As Integer
        If hq < 0 Or hq > game.Data.UnitCounter Then Return 0
        ux = game.Data.UnitObj(unr).X : uy = game.Data.UnitObj(unr).Y
        hx = game.Data.UnitObj(hq).X : hy = game.Data.UnitObj(hq).Y
        If usetemp Then
            If game.Data.UnitObj(unr).TempX > -1 Then ux = game.Data.UnitObj(unr).TempX : uy = game.Data.UnitObj(unr).TempY
            If game.Data.UnitObj(hq).TempX > -1 Then hx = game.Data.UnitObj(hq).TempX : hy = game.Data.UnitObj(hq).TempY
        End If
        If ux < 0 Or hx < 0 Then Return 0
        If game.Data.UnitObj(unr).Map <> game.Data.UnitObj(hq).Map Then Return 0
        dist = Distance(ux, uy, game.Data.UnitObj(unr).Map, hx, hy, game.Data.UnitObj(hq).Map, 9999)
        If dist <= game.Data.RuleVar(73) Then Return 100
        pow = CInt(100 - (dist - game.Data.RuleVar(73)) * game.Data.RuleVar(74))
        If pow < 0 Then pow = 0
        Return pow
    End Function

    '##################################################################################################
    ' Supply amounts
    '##################################################################################################

    ''' <summary>
    ''' The supply a subformation uses in a turn at full supply: BasicSupplyNeed times Qty.
    ''' </summary>
    Public Function SFSupplyUse(ByVal sfnr As Integer) As Integer
        Return CInt(game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).BasicSupplyNeed * game.Data.SFObj(sfnr).Qty)
    End Function

    ''' <summary>
    ''' The supply the unit uses in a turn, leaving out subformation skipsf (-1 = none); with
    ''' withpassengers the units it carries are added.
    ''' </summary>
    Public Function UnitSupplyUse(ByVal unr As Integer, ByVal withpassengers As Boolean, ByVal skipsf As Integer) As Integer
        Dim i, sf, total As Integer
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If sf <> skipsf Then total += SFSupplyUse(sf)
        Next
        If withpassengers Then
            For i = 0 To game.Data.UnitObj(unr).PassengerCounter
                total += UnitSupplyUse(game.Data.UnitObj(unr).PassengerList(i), False, skipsf)
            Next
        End If
        Return total
    End Function

    ''' <summary>
    ''' The most supply the unit can hold: one turn of its use plus what its subformations carry
    ''' (SupplyCarry times Qty), leaving out subformation skipsf (-1 = none).
    ''' </summary>
    Public Function UnitSupplyStore(ByVal unr As Integer, ByVal skipsf As Integer) As Integer
        Dim i, sf, total As Integer
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If sf <> skipsf Then
                total += SFSupplyUse(sf) + game.Data.SFTypeObj(game.Data.SFObj(sf).Type).SupplyCarry * game.Data.SFObj(sf).Qty
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' The supply the unit asks for to fill its store, not below 0. With userequest the unit's
    ''' standing order SOSupReqPercent scales the request.
    ''' </summary>
    Public Function UnitSupplyNeed(ByVal unr As Integer, ByVal userequest As Boolean) As Integer
        Dim need As Integer
        need = UnitSupplyStore(unr, -1) - game.Data.UnitObj(unr).Supply
        If need < 0 Then need = 0
        If userequest Then need = CInt(Int(need * (game.Data.UnitObj(unr).SOSupReqPercent / 100)))
        Return need
    End Function

    ''' <summary>
    ''' The supply an HQ really has to hand out: its Supply minus its Reserve, not below 0.
    ''' </summary>
    Public Function GetRealHQSupplyPts(ByVal unr As Integer) As Integer
        Dim pts As Integer
        pts = game.Data.UnitObj(unr).Supply - game.Data.UnitObj(unr).Reserve
        If pts < 0 Then pts = 0
        Return pts
    End Function

    '##################################################################################################
    ' Recon and zone of control
    ' A unit spreads recon and ZOC points over the hexes up to 4 steps away: its own hex gets the
    ' full value, distance d gets RuleVar(10 + d) of its recon and RuleVar(20 + d) of its ZOC.
    ' With RuleVar(328) = 1 allies share recon. Owned hexes and their neighbours keep at least
    ' RuleVar(8) recon.
    '##################################################################################################

    ''' <summary>
    ''' The unit's zone of control points: PowerPts times Qty of its land subformations.
    ''' </summary>
    Public Function GetUnitZOC(ByVal unr As Integer) As Integer
        Dim i, sf, tp, total As Integer
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(tp).Theater = 0 Then total += CInt(game.Data.SFTypeObj(tp).PowerPts * game.Data.SFObj(sf).Qty)
        Next
        Return total
    End Function

    ''' <summary>
    ''' The unit's recon points into a hex of landscape lt: (PowerPts + ExtraRecon(lt)) times Qty of
    ''' its subformations.
    ''' </summary>
    Private Function GetUnitRecon(ByVal unr As Integer, ByVal lt As Integer) As Integer
        Dim i, sf, tp As Integer
        Dim total As Single
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            tp = game.Data.SFObj(sf).Type
            total += game.Data.SFTypeObj(tp).PowerPts * game.Data.SFObj(sf).Qty
            If lt > -1 Then
                If lt <= UBound(game.Data.SFTypeObj(tp).ExtraRecon) Then total += game.Data.SFTypeObj(tp).ExtraRecon(lt) * game.Data.SFObj(sf).Qty
            End If
        Next
        Return CInt(total)
    End Function

    Private Function ReconMod(ByVal dist As Integer) As Single
        If dist = 0 Then Return 1
        If dist > 4 Then Return 0
        Return game.Data.RuleVar(10 + dist)
    End Function

    Private Function ZOCMod(ByVal dist As Integer) As Single
        If dist = 0 Then Return 1
        If dist > 4 Then Return 0
        Return game.Data.RuleVar(20 + dist)
    End Function

    ''' <summary>
    ''' The regimes that take recon from units of regnr: regnr itself and, with RuleVar(328) = 1,
    ''' its allies.
    ''' </summary>
    Private Function ReconTakers(ByVal regnr As Integer) As SimpleList
        Dim r As Integer
        Dim lst As New SimpleList
        lst.Add(regnr, 0, 0, 0, 0, 0, 0, False)
        If game.Data.RuleVar(328) = 1 Then
            For r = 0 To game.Data.RegimeCounter
                If r <> regnr And IsAlliedOrSelf(r, regnr, False) Then lst.Add(r, 0, 0, 0, 0, 0, 0, False)
            Next
        End If
        Return lst
    End Function

    ''' <summary>
    ''' All hexes of map up to range steps from (x, y), with their distance in Weight.
    ''' </summary>
    Private Function HexesInRange(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal range As Integer) As CoordList
        Dim lst As New CoordList
        Dim dx, xx, yy, d As Integer
        For dx = -range To range
            xx = x + dx
            If game.Data.MapObj(map).MapLoop Then
                If xx < 0 Then xx += game.Data.MapObj(map).MapWidth + 1
                If xx > game.Data.MapObj(map).MapWidth Then xx -= game.Data.MapObj(map).MapWidth + 1
            End If
            If xx >= 0 And xx <= game.Data.MapObj(map).MapWidth Then
                For yy = y - range - 1 To y + range + 1
                    If yy >= 0 And yy <= game.Data.MapObj(map).MapHeight Then
                        d = Distance(x, y, map, xx, yy, map, range)
                        If d <= range Then lst.AddCoord(xx, yy, map)
                    End If
                Next
            End If
        Next
        Return lst
    End Function

    ''' <summary>
    ''' True when the hex or one of its neighbours is held by regnr or, with RuleVar(328) = 1, by
    ''' an ally; such hexes always keep RuleVar(8) recon.
    ''' </summary>
    Private Function HasFreeRecon(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer) As Boolean
        Dim d As Integer
        Dim c As Coordinate
        If OwnedForRecon(game.Data.MapObj(map).HexObj(x, y).Regime, regnr) Then Return True
        For d = 1 To 6
            c = HexNeighbourSameMap(x, y, map, d)
            If c.onmap Then
                If OwnedForRecon(game.Data.MapObj(map).HexObj(c.x, c.y).Regime, regnr) Then Return True
            End If
        Next
        Return False
    End Function

    Private Function OwnedForRecon(ByVal hexreg As Integer, ByVal regnr As Integer) As Boolean
        If hexreg = -1 Then Return False
        If hexreg = regnr Then Return True
        Return game.Data.RuleVar(328) = 1 And game.Data.RegimeObj(regnr).RegimeRel(hexreg) = 2
    End Function

    ''' <summary>
    ''' A regime with recon on a hex sees it now and remembers its landscape, sprite and owner.
    ''' MaxRecon follows the recon of the regime whose turn it is.
    ''' </summary>
    Private Sub ApplySight(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer)
        With game.Data.MapObj(map).HexObj(x, y)
            If .ReconPts(regnr) >= 1 Then
                .SeeNow(regnr) = 1
                .LastLT(regnr) = .LandscapeType
                .LastSpr(regnr) = .SpriteNr
                .LastReg(regnr) = .Regime
                game.Data.MapObj(map).CanSee = True
            End If
            If regnr = game.Data.Turn Then .MaxRecon = .ReconPts(regnr)
        End With
    End Sub

    ''' <summary>
    ''' Adds (sign 1) or takes away (sign -1) the recon of unit unr standing at (x, y) for regnr and
    ''' the regimes sharing its recon, and with dozoc its ZOC for regnr. With updatesight the
    ''' regimes' view of the hexes is refreshed.
    ''' </summary>
    Private Sub ChangeUnitReconZOC(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer, ByVal sign As Integer, ByVal dozoc As Boolean, ByVal updatesight As Boolean)
        Dim hexes As CoordList
        Dim takers As SimpleList
        Dim i, j, r, d, rv, zoc As Integer
        If regnr < 0 Or unr < 0 Then Exit Sub
        hexes = HexesInRange(x, y, map, 4)
        takers = ReconTakers(regnr)
        zoc = GetUnitZOC(unr)
        For i = 0 To hexes.counter
            With game.Data.MapObj(map).HexObj(hexes.coord(i).x, hexes.coord(i).y)
                d = Distance(x, y, map, hexes.coord(i).x, hexes.coord(i).y, map, 4)
                rv = CInt(GetUnitRecon(unr, .LandscapeType) * ReconMod(d))
                For j = 0 To takers.Counter
                    r = takers.Id(j)
                    .ReconPts(r) += sign * rv
                    If .ReconPts(r) < 0 Then .ReconPts(r) = 0
                    If sign < 0 And .ReconPts(r) < game.Data.RuleVar(8) Then
                        If HasFreeRecon(hexes.coord(i).x, hexes.coord(i).y, map, r) Then .ReconPts(r) = CInt(game.Data.RuleVar(8))
                    End If
                    If updatesight Then ApplySight(hexes.coord(i).x, hexes.coord(i).y, map, r)
                Next
                If dozoc Then
                    .ZOCPts(regnr) += sign * CInt(zoc * ZOCMod(d))
                    If .ZOCPts(regnr) < 0 Then .ZOCPts(regnr) = 0
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Adds the recon and ZOC of the units standing on (x, y) to the hexes around it for regnr:
    ''' recon from regnr's units (and allied units with RuleVar(328) = 1), ZOC from regnr's own.
    ''' </summary>
    Public Sub SetHexReconAndZOC(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer)
        Dim i, u, d, j, rv, zoc As Integer
        Dim hexes As CoordList
        If game.Data.MapObj(map).HexObj(x, y).UnitCounter = -1 Then Exit Sub
        hexes = HexesInRange(x, y, map, 4)
        For i = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            u = game.Data.MapObj(map).HexObj(x, y).UnitList(i)
            If OwnedForRecon(game.Data.UnitObj(u).Regime, regnr) Then
                If game.Data.UnitObj(u).Regime = regnr Then zoc = GetUnitZOC(u) Else zoc = 0
                For j = 0 To hexes.counter
                    With game.Data.MapObj(map).HexObj(hexes.coord(j).x, hexes.coord(j).y)
                        d = Distance(x, y, map, hexes.coord(j).x, hexes.coord(j).y, map, 4)
                        rv = CInt(GetUnitRecon(u, .LandscapeType) * ReconMod(d))
                        .ReconPts(regnr) += rv
                        If zoc > 0 Then .ZOCPts(regnr) += CInt(zoc * ZOCMod(d))
                    End With
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Moves the recon and ZOC of unit unr from (x1, y1, map1) to (x2, y2, map2) for regnr. Either
    ''' position may be -1 to only take away or only add. With updatesight the view of the touched
    ''' hexes is refreshed; with doconquest ZOC conquest runs on the hexes around the new position;
    ''' dozoc False moves recon only.
    ''' </summary>
    Public Sub SetHexReconAndZOCUnitMoves(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, ByVal regnr As Integer, ByVal unr As Integer, ByVal updatesight As Boolean, ByVal doconquest As Boolean, ByVal dozoc As Boolean)
        Dim hexes As CoordList
        Dim i As Integer
        If x1 > -1 And y1 > -1 And map1 > -1 Then ChangeUnitReconZOC(unr, x1, y1, map1, regnr, -1, dozoc, updatesight)
        If x2 > -1 And y2 > -1 And map2 > -1 Then
            ChangeUnitReconZOC(unr, x2, y2, map2, regnr, 1, dozoc, updatesight)
            If doconquest Then
                hexes = HexesInRange(x2, y2, map2, 4)
                For i = 0 To hexes.counter
                    DoZOCConquest(hexes.coord(i).x, hexes.coord(i).y, map2, regnr)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the recon of unit unr standing at (x, y) around it for regnr and refreshes the view.
    ''' </summary>
    Public Sub SetOnlyReconAround(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer, ByVal unr As Integer)
        ChangeUnitReconZOC(unr, x, y, map, regnr, 1, False, True)
    End Sub

    ''' <summary>
    ''' Adds the ZOC of unit unr standing at (x, y) around it for regnr.
    ''' </summary>
    Public Sub SetOnlyZOCAround(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer, ByVal unr As Integer)
        Dim hexes As CoordList
        Dim i, d, zoc As Integer
        If regnr < 0 Then Exit Sub
        zoc = GetUnitZOC(unr)
        hexes = HexesInRange(x, y, map, 4)
        For i = 0 To hexes.counter
            d = Distance(x, y, map, hexes.coord(i).x, hexes.coord(i).y, map, 4)
            game.Data.MapObj(map).HexObj(hexes.coord(i).x, hexes.coord(i).y).ZOCPts(regnr) += CInt(zoc * ZOCMod(d))
        Next
    End Sub

    ''' <summary>
    ''' Takes zoc points, spread as a unit's ZOC from (x, y), away from regnr, not below 0.
    ''' </summary>
    Public Sub RemoveZOCPts(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal zoc As Integer, ByVal regnr As Integer)
        Dim hexes As CoordList
        Dim i, d As Integer
        If x < 0 Or y < 0 Or map < 0 Or regnr < 0 Then Exit Sub
        hexes = HexesInRange(x, y, map, 4)
        For i = 0 To hexes.counter
            d = Distance(x, y, map, hexes.coord(i).x, hexes.coord(i).y, map, 4)
            With game.Data.MapObj(map).HexObj(hexes.coord(i).x, hexes.coord(i).y)
                .ZOCPts(regnr) -= CInt(zoc * ZOCMod(d))
                If .ZOCPts(regnr) < 0 Then .ZOCPts(regnr) = 0
            End With
        Next
    End Sub

    ''' <summary>
    ''' Works out recon and ZOC of regnr afresh on every hex up to 4 steps from (x, y), from all
    ''' units on the map and the free recon of owned hexes, and refreshes the view there.
    ''' </summary>
    Public Sub SetHexReconAndZOCAround(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer)
        Dim hexes As CoordList
        Dim near As New SimpleList
        Dim takers As SimpleList
        Dim i, j, k, u, r, d, hx, hy As Integer
        Dim recon, zoc As Integer
        If regnr < 0 Then Exit Sub
        takers = ReconTakers(regnr)
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).X > -1 And game.Data.UnitObj(u).Map = map And game.Data.UnitObj(u).OnBoard = -1 Then
                If Distance(x, y, map, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, map, 8) <= 8 Then near.Add(u, 0, 0, 0, 0, 0, 0, False)
            End If
        Next
        hexes = HexesInRange(x, y, map, 4)
        For i = 0 To hexes.counter
            hx = hexes.coord(i).x
            hy = hexes.coord(i).y
            For k = 0 To takers.Counter
                r = takers.Id(k)
                recon = 0
                zoc = 0
                For j = 0 To near.Counter
                    u = near.Id(j)
                    d = Distance(hx, hy, map, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, map, 4)
                    If d <= 4 Then
                        If OwnedForRecon(game.Data.UnitObj(u).Regime, r) Then recon += CInt(GetUnitRecon(u, game.Data.MapObj(map).HexObj(hx, hy).LandscapeType) * ReconMod(d))
                        If game.Data.UnitObj(u).Regime = r Then zoc += CInt(GetUnitZOC(u) * ZOCMod(d))
                    End If
                Next
                If recon < game.Data.RuleVar(8) Then
                    If HasFreeRecon(hx, hy, map, r) Then recon = CInt(game.Data.RuleVar(8))
                End If
                game.Data.MapObj(map).HexObj(hx, hy).ReconPts(r) = recon
                If r = regnr Then game.Data.MapObj(map).HexObj(hx, hy).ZOCPts(r) = zoc
                ApplySight(hx, hy, map, r)
            Next
        Next
    End Sub

    ''' <summary>
    ''' How well regnr sees unit unr: x is 0 (not seen) to 3 (full info), from the recon on the
    ''' unit's hex minus the landscape's HidePts against RuleVar(8), (55) and (56). At level 2, y
    ''' is how far that recon lies above the partial threshold RuleVar(55) (GetPower's detail),
    ''' else 0.
    ''' </summary>
    Public Function GetReconMinusHide(ByVal unr As Integer, ByVal regnr As Integer) As Coordinate
        Dim c As New Coordinate
        Dim v As Integer
        c.x = 0
        c.y = 0
        If game.Data.UnitObj(unr).X < 0 Or regnr < 0 Then Return c
        With game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y)
            v = .ReconPts(regnr) - game.Data.LandscapeTypeObj(.LandscapeType).HidePts
        End With
        If v < game.Data.RuleVar(8) Then
            c.x = 0
        ElseIf v < game.Data.RuleVar(55) Then
            c.x = 1
        ElseIf v < game.Data.RuleVar(56) Then
            c.x = 2
            c.y = CInt(v - game.Data.RuleVar(55))
        Else
            c.x = 3
        End If
        Return c
    End Function

    ''' <summary>
    ''' How well regnr sees unit unr, 0 (not) to 3 (fully). Own and allied units and games without
    ''' fog of war are seen fully.
    ''' </summary>
    Public Function CanWeSeeUnit(ByVal unr As Integer, ByVal regnr As Integer) As Integer
        If game.Data.FOWOn = False Then Return 3
        If IsAlliedOrSelf(game.Data.UnitObj(unr).Regime, regnr, False) Then Return 3
        Return GetReconMinusHide(unr, regnr).x
    End Function

    ''' <summary>
    ''' True when the hex holds units hostile to regnr. Units at war count; with alsoneutral units
    ''' of every regime that is not allied count too. Without alsohidden a unit only counts when
    ''' regnr can see it; with onlyland air-only units are left out.
    ''' </summary>
    Public Function VisibleEnemyUnitsInHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer, ByVal alsohidden As Boolean, ByVal alsoneutral As Boolean, ByVal onlyland As Boolean) As Boolean
        Dim i, u, ureg As Integer
        For i = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            u = game.Data.MapObj(map).HexObj(x, y).UnitList(i)
            ureg = game.Data.UnitObj(u).Regime
            If IsHostileNotSelf(regnr, ureg) Or (alsoneutral And IsHostileNotSelf2(regnr, ureg)) Then
                If alsohidden Or CanWeSeeUnit(u, regnr) > 0 Then
                    If Not onlyland Or HasGroundOrNavy(u) Then Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Lets regnr take hex (x, y) by zone of control: a land hex held by a regime at war with
    ''' regnr, or an unowned land hex (RuleVar(79) = 1), that holds no units of other non-allied
    ''' regimes, where regnr has at least RuleVar(9) (enemy) or RuleVar(10) (neutral) ZOC points,
    ''' RuleVar(40) times the owner's ZOC and, for an enemy hex, RuleVar(307) points. With
    ''' RuleVar(901) = 1 unowned locations are never taken this way.
    ''' </summary>
    Public Sub DoZOCConquest(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer)
        Dim owner, i, u, newowner As Integer
        Dim zoc As Integer
        If regnr < 0 Then Exit Sub
        With game.Data.MapObj(map).HexObj(x, y)
            If .LandscapeType < 0 Then Exit Sub
            If game.Data.LandscapeTypeObj(.LandscapeType).IsSea Then Exit Sub
            owner = .Regime
            If owner = regnr Then Exit Sub
            If owner > -1 Then
                If Not IsHostileNotSelf(regnr, owner) Then Exit Sub
            Else
                If game.Data.RuleVar(79) <> 1 Then Exit Sub
                If game.Data.RuleVar(901) = 1 And .Location > -1 Then Exit Sub
            End If
            For i = 0 To .UnitCounter
                u = .UnitList(i)
                If Not IsAlliedOrSelf(regnr, game.Data.UnitObj(u).Regime, False) Then Exit Sub
            Next
            zoc = .ZOCPts(regnr)
            If owner > -1 Then
                If zoc < game.Data.RuleVar(9) Or zoc < game.Data.RuleVar(307) Then Exit Sub
                If zoc < game.Data.RuleVar(40) * .ZOCPts(owner) Then Exit Sub
            Else
                If zoc < game.Data.RuleVar(10) Or zoc < 1 Then Exit Sub
            End If
            newowner = regnr
            If game.Data.RegimeObj(regnr).UberRegime > -1 Then newowner = game.Data.RegimeObj(regnr).UberRegime
            If game.Data.RuleVar(840) = 1 And .OrigOwner > -1 Then
                If IsAlliedOrSelf(regnr, .OrigOwner, False) Then newowner = .OrigOwner
            End If
            .Regime = newowner
            If .Location > -1 Then
                ' As a town taken by moving in (ProcessingClass.ExecuteMovement): no HQ, production
                ' cleared and its type's AutoProd started again.
                With game.Data.LocObj(.Location)
                    .HQ = -1
                    For i = 0 To 3
                        .Production(i) = -1 : .ProdPercent(i) = 0 : .ProdPointRemainder(i) = 0
                    Next
                    If game.Data.LocTypeObj(.Type).AutoProd > -1 Then
                        .Production(0) = game.Data.LocTypeObj(.Type).AutoProd
                        .ProdPercent(0) = 100
                    End If
                End With
                UpgradeProduction(.Location)
            End If
        End With
        game.HandyFunctionsObj.HistoryAddHex(x, y, map, newowner, -1, -1, -1, Nothing, -1, "", -1)
    End Sub

    '##################################################################################################
    ' Movement and reach predictions
    ' A prediction fills EditObj.TempValue(map).Value(x, y) with the AP cost to reach each hex from
    ' the start hex (9999 = not reached) and EditObj.TempCameFrom(map).Value(x, y) with the hex it
    ' was reached from (onmap False at the start hex and at unreached hexes). Only the start map is
    ' searched. Each call makes new layers, so a copy of the old TempValue array stays intact.
    '##################################################################################################

    ''' <summary>
    ''' New TempValue and TempCameFrom layers for every map, every TempValue set to value and every
    ''' came-from off the map.
    ''' </summary>
    Public Sub RedimTempValue(ByVal value As Integer)
        Dim m, x, y As Integer
        ReDim game.EditObj.TempValue(game.Data.MapCounter)
        ReDim game.EditObj.TempCameFrom(game.Data.MapCounter)
        For m = 0 To game.Data.MapCounter
            game.EditObj.TempValue(m) = New MapMatrix2(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
            game.EditObj.TempCameFrom(m) = New MapMatrix2Coordinate(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
            For x = 0 To game.Data.MapObj(m).MapWidth
                For y = 0 To game.Data.MapObj(m).MapHeight
                    game.EditObj.TempValue(m).Value(x, y) = value
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' New TempValue3 layers for every map, every value set to value.
    ''' </summary>
    Public Sub RedimTempValue3(ByVal value As Integer)
        Dim m, x, y As Integer
        ReDim game.EditObj.TempValue3(game.Data.MapCounter)
        For m = 0 To game.Data.MapCounter
            game.EditObj.TempValue3(m) = New MapMatrix2(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
            For x = 0 To game.Data.MapObj(m).MapWidth
                For y = 0 To game.Data.MapObj(m).MapHeight
                    game.EditObj.TempValue3(m).Value(x, y) = value
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' True when a regime at war with regnr has ZOC points on the hex.
    ''' </summary>
    Private Function InEnemyZOC(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer) As Boolean
        Dim r As Integer
        If regnr < 0 Then Return False
        For r = 0 To game.Data.RegimeCounter
            If game.Data.MapObj(map).HexObj(x, y).ZOCPts(r) > 0 Then
                If IsHostileNotSelf(regnr, r) Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when units of regnr or its allies stand on the hex.
    ''' </summary>
    Private Function HasFriendlyUnits(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer) As Boolean
        Dim i As Integer
        For i = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            If IsAlliedOrSelf(regnr, game.Data.UnitObj(game.Data.MapObj(map).HexObj(x, y).UnitList(i)).Regime, False) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The AP one step costs for movetype from (x, y) into its neighbour (nx, ny) in direction:
    ''' the landscape's MoveCost, or the road's MoveCostOverrule when a road on that side is
    ''' cheaper, times MoveTypePenalty percent, less moveredux percent. Navy may enter an own or
    ''' allied port. Land units (theater 0) add the hex's APPenalty for regnr unless
    ''' noterritorycost, and RuleVar(323) for entering enemy ZOC (doubled across an unbridged
    ''' river) unless nozoc. 9999 means impassable.
    ''' </summary>
    Private Function StepCost(ByVal regnr As Integer, ByVal movetype As Integer, ByVal theater As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nx As Integer, ByVal ny As Integer, ByVal map As Integer, ByVal direction As Integer, ByVal noterritorycost As Boolean, ByVal nozoc As Boolean, ByVal moveredux As Integer) As Integer
        Dim lt, side, cost, rc, zp As Integer
        If movetype < 0 Or movetype > 99 Then Return 9999
        lt = game.Data.MapObj(map).HexObj(nx, ny).LandscapeType
        If lt < 0 Then Return 9999
        If direction < 1 Or direction > 6 Then direction = HexFacing(x, y, map, nx, ny, map)
        side = direction - 1
        cost = game.Data.LandscapeTypeObj(lt).MoveCost(movetype)
        If side > -1 Then
            If game.Data.MapObj(map).HexObj(x, y).RoadType(side) > -1 Then
                rc = game.Data.RoadTypeObj(game.Data.MapObj(map).HexObj(x, y).RoadType(side)).MoveCostOverrule(movetype)
                If rc > 0 And rc < cost Then cost = rc
            End If
        End If
        If cost >= 9999 And theater = 1 Then
            If IsHexPort(nx, ny, map) And IsAlliedOrSelf(regnr, game.Data.MapObj(map).HexObj(nx, ny).Regime, False) Then
                cost = game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).MoveCost(movetype)
            End If
        End If
        If cost >= 9999 Then Return 9999
        cost = CInt(cost * (game.Data.MoveTypePenalty(movetype) / 100))
        If moveredux > 0 Then cost = CInt(cost * ((100 - moveredux) / 100))
        If theater = 0 And regnr > -1 Then
            If Not noterritorycost Then cost += game.Data.MapObj(map).HexObj(nx, ny).APPenalty(regnr)
            If Not nozoc Then
                If InEnemyZOC(nx, ny, map, regnr) Then
                    zp = CInt(game.Data.RuleVar(323))
                    If side > -1 Then
                        If game.Data.MapObj(map).HexObj(x, y).RiverType(side) > -1 And Not game.Data.MapObj(map).HexObj(x, y).Bridge(side) Then zp = zp * 2
                    End If
                    cost += zp
                End If
            End If
        End If
        If cost < 0 Then cost = 0
        If cost >= 9999 Then Return 9999
        Return cost
    End Function

    ''' <summary>
    ''' The step cost for a group of move types: the dearest of them, since a unit moves at the pace
    ''' of its slowest subformation.
    ''' </summary>
    Private Function GroupStepCost(ByVal regnr As Integer, ByRef movetypes() As Integer, ByRef redux() As Integer, ByVal ntypes As Integer, ByVal theater As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nx As Integer, ByVal ny As Integer, ByVal map As Integer, ByVal direction As Integer, ByVal noterritorycost As Boolean, ByVal nozoc As Boolean) As Integer
        Dim i, c, worst As Integer
        If ntypes < 0 Then Return 9999
        worst = 0
        For i = 0 To ntypes
            c = StepCost(regnr, movetypes(i), theater, x, y, nx, ny, map, direction, noterritorycost, nozoc, redux(i))
            If c >= 9999 Then Return 9999
            If c > worst Then worst = c
        Next
        Return worst
    End Function

    ''' <summary>
    ''' The cheapest-path search behind every prediction (see the section note). Hexes cost more than
    ''' maxap, further than maxdist steps, marked in blocked, or impassable are not reached. With
    ''' stopatenemy hexes holding seen non-allied units can't be entered (not by air), except the
    ''' target hex, or any such hex with enemyends, which may end a path but is not passed through;
    ''' with friendlyonly only own or allied hexes and unowned sea; with zocstops the path ends on a
    ''' hex in enemy ZOC unless friendly units stand there. With prognosis enemy units and ZOC are
    ''' ignored. The search ends early once the target hex is reached. Returns the reached hexes.
    ''' </summary>
    Private Function Predict(ByVal regnr As Integer, ByRef movetypes() As Integer, ByRef redux() As Integer, ByVal ntypes As Integer, ByVal theater As Integer, ByVal maxap As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal stopatenemy As Boolean, ByVal friendlyonly As Boolean, ByVal zocstops As Boolean, ByVal noterritorycost As Boolean, ByVal prognosis As Boolean, ByVal enemyends As Boolean, ByVal blocked As MapMatrix2Boolean, ByVal targetx As Integer, ByVal targety As Integer, ByVal targetmap As Integer, ByVal maxdist As Integer) As CoordList
        Dim result As New CoordList
        Dim done(,) As Boolean
        Dim hcost(), hx(), hy() As Integer
        Dim hcount, cx, cy, ccost, d, nc, st, i, p, c2 As Integer
        Dim n, fromc As Coordinate
        Dim expand As Boolean
        Dim th As Integer

        RedimTempValue(9999)
        If map < 0 Or map > game.Data.MapCounter Then Return result
        If x < 0 Or y < 0 Or x > game.Data.MapObj(map).MapWidth Or y > game.Data.MapObj(map).MapHeight Then Return result
        If prognosis Then
            stopatenemy = False
            zocstops = False
        End If
        th = theater
        If th = 99 Then th = -1
        ReDim done(game.Data.MapObj(map).MapWidth, game.Data.MapObj(map).MapHeight)
        ReDim hcost(64), hx(64), hy(64)
        hcount = 0
        hcost(0) = 0 : hx(0) = x : hy(0) = y
        game.EditObj.TempValue(map).Value(x, y) = 0

        Do While hcount >= 0
            ' take the cheapest open hex off the heap
            ccost = hcost(0) : cx = hx(0) : cy = hy(0)
            hcost(0) = hcost(hcount) : hx(0) = hx(hcount) : hy(0) = hy(hcount)
            hcount -= 1
            p = 0
            Do
                c2 = p * 2 + 1
                If c2 > hcount Then Exit Do
                If c2 + 1 <= hcount Then
                    If hcost(c2 + 1) < hcost(c2) Then c2 += 1
                End If
                If hcost(c2) >= hcost(p) Then Exit Do
                st = hcost(p) : hcost(p) = hcost(c2) : hcost(c2) = st
                st = hx(p) : hx(p) = hx(c2) : hx(c2) = st
                st = hy(p) : hy(p) = hy(c2) : hy(c2) = st
                p = c2
            Loop
            If Not done(cx, cy) Then
                done(cx, cy) = True
                result.AddCoord(cx, cy, map)
                If cx = targetx And cy = targety And map = targetmap Then Exit Do
                expand = True
                If zocstops And th <> 2 And Not (cx = x And cy = y) Then
                    If InEnemyZOC(cx, cy, map, regnr) And Not HasFriendlyUnits(cx, cy, map, regnr) Then expand = False
                End If
                If stopatenemy And enemyends And th <> 2 And Not (cx = x And cy = y) Then
                    If VisibleEnemyUnitsInHex(cx, cy, map, regnr, False, True, False) Then expand = False
                End If
                If expand Then
                    fromc = New Coordinate
                    fromc.x = cx : fromc.y = cy : fromc.map = map : fromc.onmap = True
                    For d = 1 To 6
                        n = HexNeighbourSameMap(cx, cy, map, d)
                        If n.onmap Then
                            If Not done(n.x, n.y) Then
                                If CanEnterHex(regnr, th, n.x, n.y, map, stopatenemy And Not (enemyends Or (n.x = targetx And n.y = targety And map = targetmap)), friendlyonly, blocked) Then
                                    If maxdist >= 9999 OrElse Distance(x, y, map, n.x, n.y, map, maxdist) <= maxdist Then
                                        st = GroupStepCost(regnr, movetypes, redux, ntypes, th, cx, cy, n.x, n.y, map, d, noterritorycost, prognosis)
                                        If st < 9999 Then
                                            nc = ccost + st
                                            If nc <= maxap And nc < game.EditObj.TempValue(map).Value(n.x, n.y) Then
                                                game.EditObj.TempValue(map).Value(n.x, n.y) = nc
                                                game.EditObj.TempCameFrom(map).Value(n.x, n.y) = fromc
                                                ' put it on the heap
                                                hcount += 1
                                                If hcount > UBound(hcost) Then
                                                    ReDim Preserve hcost(hcount * 2)
                                                    ReDim Preserve hx(hcount * 2)
                                                    ReDim Preserve hy(hcount * 2)
                                                End If
                                                hcost(hcount) = nc : hx(hcount) = n.x : hy(hcount) = n.y
                                                i = hcount
                                                Do While i > 0
                                                    p = (i - 1) \ 2
                                                    If hcost(p) <= hcost(i) Then Exit Do
                                                    st = hcost(p) : hcost(p) = hcost(i) : hcost(i) = st
                                                    st = hx(p) : hx(p) = hx(i) : hx(i) = st
                                                    st = hy(p) : hy(p) = hy(i) : hy(i) = st
                                                    i = p
                                                Loop
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Loop
        Return result
    End Function

    Private Function CanEnterHex(ByVal regnr As Integer, ByVal theater As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal stopatenemy As Boolean, ByVal friendlyonly As Boolean, ByVal blocked As MapMatrix2Boolean) As Boolean
        Dim hreg As Integer
        If Not IsNothing(blocked) Then
            If x <= UBound(blocked.Value, 1) And y <= UBound(blocked.Value, 2) Then
                If blocked.Value(x, y) Then Return False
            End If
        End If
        If friendlyonly Then
            hreg = game.Data.MapObj(map).HexObj(x, y).Regime
            If hreg = -1 Then
                If Not game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).IsSea Then Return False
            ElseIf Not IsAlliedOrSelf(regnr, hreg, False) Then
                Return False
            End If
        End If
        If stopatenemy And theater <> 2 Then
            ' Only the enemies regnr can see: a move into unseen ones is stopped (ambushed) in
            ' ProcessingClass.ExecuteMovement.
            If VisibleEnemyUnitsInHex(x, y, map, regnr, False, True, False) Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Collects the move types of the subformations a unit moves with: its navy ones if it has any,
    ''' else its land ones, else its air ones. Returns the theater (0 land, 1 navy, 2 air, -1 none)
    ''' and fills movetypes, redux (MoveRedux) and ntypes (highest index).
    ''' </summary>
    Private Function UnitMoveTypes(ByVal unr As Integer, ByRef movetypes() As Integer, ByRef redux() As Integer, ByRef ntypes As Integer) As Integer
        Dim i, tp, th, t As Integer
        th = -1
        For Each t In New Integer() {1, 0, 2}
            For i = 0 To game.Data.UnitObj(unr).SFCount
                If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type).Theater = t Then th = t
            Next
            If th > -1 Then Exit For
        Next
        ntypes = -1
        ReDim movetypes(game.Data.UnitObj(unr).SFCount + 1)
        ReDim redux(game.Data.UnitObj(unr).SFCount + 1)
        For i = 0 To game.Data.UnitObj(unr).SFCount
            tp = game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type
            If game.Data.SFTypeObj(tp).Theater = th Then
                ntypes += 1
                movetypes(ntypes) = SFMoveType(game.Data.UnitObj(unr).SFList(i))
                redux(ntypes) = game.Data.SFTypeObj(tp).MoveRedux
            End If
        Next
        Return th
    End Function

    ''' <summary>
    ''' The lowest Ap of the unit's subformations of one theater, 0 when none.
    ''' </summary>
    Private Function LowestApOfTheater(ByVal unr As Integer, ByVal theater As Integer) As Integer
        Dim i, sf, lowest As Integer
        lowest = 99999
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater = theater Then
                If game.Data.SFObj(sf).Ap < lowest Then lowest = game.Data.SFObj(sf).Ap
            End If
        Next
        If lowest = 99999 Then lowest = 0
        Return lowest
    End Function

    ''' <summary>
    ''' Predicts where unit unr can move from (x, y, map) this turn, at the pace of its slowest
    ''' subformation and within its lowest Ap (or within apvalue with overruleap). The flags are
    ''' those of MakeMovePrediction2: stopatenemy, friendlyonly, zocstops and noterritorycost.
    ''' Also marks in EditObj.TempAttack the sides of neighbouring hexes with visible enemies that
    ''' the unit could attack from a reached hex. The last eight arguments are not used.
    ''' </summary>
    Public Sub MakeMovePrediction(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal stopatenemy As Boolean, ByVal friendlyonly As Boolean, ByVal zocstops As Boolean, ByVal noterritorycost As Boolean, ByVal overruleap As Boolean, ByVal apvalue As Integer, ByVal flag11 As Boolean, ByVal flag12 As Boolean, ByVal flag13 As Boolean, ByVal flag14 As Boolean, ByVal flag15 As Boolean, ByVal flag16 As Boolean, ByVal flag17 As Boolean, ByVal int18 As Integer)
        Dim reached As CoordList
        Dim i, d As Integer
        Dim n As Coordinate
        reached = UnitPrediction(unr, x, y, map, stopatenemy, friendlyonly, zocstops, noterritorycost, overruleap, apvalue, 0, Nothing, 9999)
        ReDim game.EditObj.TempAttack(game.Data.MapCounter)
        For i = 0 To game.Data.MapCounter
            game.EditObj.TempAttack(i) = New MapMatrix3Boolean(game.Data.MapObj(i).MapWidth, game.Data.MapObj(i).MapHeight, 5)
        Next
        If game.Data.UnitObj(unr).Regime < 0 Then Exit Sub
        For i = 0 To reached.counter
            For d = 1 To 6
                n = HexNeighbourSameMap(reached.coord(i).x, reached.coord(i).y, map, d)
                If n.onmap Then
                    If VisibleEnemyUnitsInHex(n.x, n.y, map, game.Data.UnitObj(unr).Regime, False, False, False) Then
                        game.EditObj.TempAttack(map).Value(n.x, n.y, HexFacing(n.x, n.y, map, reached.coord(i).x, reached.coord(i).y, map) - 1) = True
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' MakeMovePrediction for the AI: extraap is added to the AP budget, hexes marked True in
    ''' blocked can't be entered and hexes further than maxdist steps are not reached. TempAttack
    ''' is left alone. Arguments 11 to 18 are not used.
    ''' </summary>
    Public Sub MakeMovePrediction3(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal stopatenemy As Boolean, ByVal friendlyonly As Boolean, ByVal zocstops As Boolean, ByVal noterritorycost As Boolean, ByVal overruleap As Boolean, ByVal apvalue As Integer, ByVal flag11 As Boolean, ByVal flag12 As Boolean, ByVal flag13 As Boolean, ByVal flag14 As Boolean, ByVal flag15 As Boolean, ByVal flag16 As Boolean, ByVal flag17 As Boolean, ByVal int18 As Integer, ByVal extraap As Integer, ByVal blocked As MapMatrix2Boolean, ByVal maxdist As Integer)
        UnitPrediction(unr, x, y, map, stopatenemy, friendlyonly, zocstops, noterritorycost, overruleap, apvalue, extraap, blocked, maxdist)
    End Sub

    Private Function UnitPrediction(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal stopatenemy As Boolean, ByVal friendlyonly As Boolean, ByVal zocstops As Boolean, ByVal noterritorycost As Boolean, ByVal overruleap As Boolean, ByVal apvalue As Integer, ByVal extraap As Integer, ByVal blocked As MapMatrix2Boolean, ByVal maxdist As Integer) As CoordList
        Dim movetypes(), redux() As Integer
        Dim ntypes, th, budget As Integer
        th = UnitMoveTypes(unr, movetypes, redux, ntypes)
        If overruleap Then
            budget = apvalue
        Else
            budget = LowestApOfTheater(unr, th)
        End If
        budget += extraap
        Return Predict(game.Data.UnitObj(unr).Regime, movetypes, redux, ntypes, th, budget, x, y, map, stopatenemy, friendlyonly, zocstops, noterritorycost, False, False, blocked, -1, -1, -1, maxdist)
    End Function

    ''' <summary>
    ''' Predicts the reach of one move type for regnr from (x, y, map) within maxap: theater 0 land,
    ''' 1 navy, 2 air, 99 supply. stopatenemy: hexes with seen non-allied units can't be entered;
    ''' friendlyonly: only own and allied hexes (and unowned sea); zocstops: a path ends on a hex in
    ''' enemy ZOC without friendly units; noterritorycost: no APPenalty for entering foreign land;
    ''' moveredux: percent off every step; prognosis: enemy units and ZOC are ignored; enemyends:
    ''' with stopatenemy a hex with seen enemy units may still end a path (NewAIClass reads the
    ''' distance to enemy-held area centres), it is only not passed through; the target hex
    ''' (targetx, targety, targetmap; -1 = none) ends the search once reached and may be entered
    ''' so even when enemy units hold it; maxdist limits the hex steps from the start; with sftype
    ''' (-1 = none) the fuel the regime holds for qty of that type (FuelForMove per 10 AP) limits the
    ''' reach. Arguments 12 to 18, 22 to 24 and 28 are not used. Returns the reached hexes.
    ''' </summary>
    Public Function MakeMovePrediction2(ByVal regnr As Integer, ByVal movetype As Integer, ByVal theater As Integer, ByVal maxap As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal stopatenemy As Boolean, ByVal friendlyonly As Boolean, ByVal zocstops As Boolean, ByVal noterritorycost As Boolean, ByVal flag12 As Boolean, ByVal flag13 As Boolean, ByVal flag14 As Boolean, ByVal flag15 As Boolean, ByVal flag16 As Boolean, ByVal flag17 As Boolean, ByVal flag18 As Boolean, ByVal moveredux As Integer, ByVal prognosis As Boolean, ByVal enemyends As Boolean, ByVal flag22 As Boolean, ByVal flag23 As Boolean, ByVal int24 As Integer, ByVal targetx As Integer, ByVal targety As Integer, ByVal targetmap As Integer, ByVal int28 As Integer, ByVal maxdist As Integer, ByVal sftype As Integer, ByVal qty As Integer) As CoordList
        Dim movetypes(0), redux(0) As Integer
        Dim fuel, fuelap As Integer
        movetypes(0) = movetype
        redux(0) = moveredux
        If sftype > -1 And regnr > -1 Then
            If game.Data.SFTypeObj(sftype).FuelForMove > 0 And game.Data.SFTypeObj(sftype).FuelRegimeVar > -1 And qty > 0 Then
                fuel = game.Data.RegimeObj(regnr).RegimeSlot(game.Data.SFTypeObj(sftype).FuelRegimeVar)
                If fuel < game.Data.SFTypeObj(sftype).FuelForMove * qty Then
                    maxap = 0
                Else
                    fuelap = CInt(Int(fuel * 10 / (game.Data.SFTypeObj(sftype).FuelForMove * qty)))
                    If fuelap < maxap Then maxap = fuelap
                End If
            End If
        End If
        Return Predict(regnr, movetypes, redux, 0, theater, maxap, x, y, map, stopatenemy, friendlyonly, zocstops, noterritorycost, prognosis, enemyends, Nothing, targetx, targety, targetmap, maxdist)
    End Function

    ''' <summary>
    ''' The AP unit unr pays to step from (x1, y1) into (x2, y2): its dearest subformation's step
    ''' cost (see StepCost), 9999 if it can't. nozoc leaves the enemy ZOC penalty out; the other
    ''' flags and the last two arguments are not used.
    ''' </summary>
    Public Function MoveApCostPreview(ByVal unr As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, ByVal nozoc As Boolean, ByVal flag9 As Boolean, ByVal flag10 As Boolean, ByVal flag11 As Boolean, ByVal flag12 As Boolean, ByVal flag13 As Boolean, ByVal flag14 As Boolean, ByVal flag15 As Boolean, ByVal int16 As Integer, ByVal int17 As Integer) As Integer
        Return MoveApCostPreview3(unr, x1, y1, map1, x2, y2, map2, nozoc, flag9, flag10, flag11, flag12, flag13, flag14, flag15, int16, int17, Nothing, 9999)
    End Function

    ''' <summary>
    ''' MoveApCostPreview that also gives 9999 when the target is marked in blocked or lies more
    ''' than maxdist steps away.
    ''' </summary>
    Public Function MoveApCostPreview3(ByVal unr As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, ByVal nozoc As Boolean, ByVal flag9 As Boolean, ByVal flag10 As Boolean, ByVal flag11 As Boolean, ByVal flag12 As Boolean, ByVal flag13 As Boolean, ByVal flag14 As Boolean, ByVal flag15 As Boolean, ByVal int16 As Integer, ByVal int17 As Integer, ByVal blocked As MapMatrix2Boolean, ByVal maxdist As Integer) As Integer
        Dim movetypes(), redux() As Integer
        Dim ntypes, th As Integer
        If map1 <> map2 Then Return 9999
        If Distance(x1, y1, map1, x2, y2, map2, maxdist) > maxdist Then Return 9999
        If Not IsNothing(blocked) Then
            If blocked.Value(x2, y2) Then Return 9999
        End If
        th = UnitMoveTypes(unr, movetypes, redux, ntypes)
        Return GroupStepCost(game.Data.UnitObj(unr).Regime, movetypes, redux, ntypes, th, x1, y1, x2, y2, map1, HexFacing(x1, y1, map1, x2, y2, map2), False, nozoc)
    End Function

    ''' <summary>
    ''' The AP a subformation of movetype and theater pays for regnr to step from (x1, y1) into
    ''' (x2, y2), with moveredux percent off; see StepCost. 9999 if it can't. The flags and the
    ''' last five arguments are not used.
    ''' </summary>
    Public Function MoveApCostPreview2(ByVal regnr As Integer, ByVal movetype As Integer, ByVal theater As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, ByVal flag10 As Boolean, ByVal flag11 As Boolean, ByVal flag12 As Boolean, ByVal flag13 As Boolean, ByVal flag14 As Boolean, ByVal flag15 As Boolean, ByVal flag16 As Boolean, ByVal flag17 As Boolean, ByVal flag18 As Boolean, ByVal moveredux As Integer, ByVal flag20 As Boolean, ByVal flag21 As Boolean, ByVal flag22 As Boolean, ByVal flag23 As Boolean, ByVal int24 As Integer, ByVal int25 As Integer, ByVal int26 As Integer, ByVal int27 As Integer, ByVal int28 As Integer) As Integer
        If map1 <> map2 Then Return 9999
        Return StepCost(regnr, movetype, theater, x1, y1, x2, y2, map1, HexFacing(x1, y1, map1, x2, y2, map2), False, False, moveredux)
    End Function

    ''' <summary>
    ''' Marks in TempValue(map) with 0 each neighbour of (x, y) that engineer unit unr can build a
    ''' road or bridge to (see ProcessingClass.BuildInfra) and gives every other hex 9999. Needs
    ''' RuleVar(32) above -1, a neighbour whose landscape allows roads, something to build on that
    ''' side and the engineer points BuildInfra takes for it: a river side's bridge cost, else (or
    ''' when that is 0) the cost of the road type built.
    ''' </summary>
    Public Sub InfraHexHighlight(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal unr As Integer)
        Dim d, side, lt, cost, ep, i, river, road, rt As Integer
        Dim n As Coordinate
        RedimTempValue(9999)
        If game.Data.RuleVar(32) < 0 Then Exit Sub
        For i = 0 To game.Data.UnitObj(unr).SFCount
            ep += game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).EP
        Next
        For d = 1 To 6
            n = HexNeighbourSameMap(x, y, map, d)
            If n.onmap Then
                side = d - 1
                lt = game.Data.MapObj(map).HexObj(n.x, n.y).LandscapeType
                If lt > -1 Then
                    If game.Data.LandscapeTypeObj(lt).CanBuildRoad Then
                        river = game.Data.MapObj(map).HexObj(x, y).RiverType(side)
                        road = game.Data.MapObj(map).HexObj(x, y).RoadType(side)
                        rt = -1
                        If road = -1 Then
                            rt = CInt(game.Data.RuleVar(32))
                        ElseIf road = game.Data.RuleVar(821) Then
                            rt = CInt(game.Data.RuleVar(820))
                        End If
                        cost = 0
                        If river > -1 Then cost = CInt(game.Data.LandscapeTypeObj(lt).RoadCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.RiverTypeObj(river).BridgeCostModifier)
                        If cost = 0 And rt > -1 Then cost = CInt(game.Data.LandscapeTypeObj(lt).RoadCostModifier * game.Data.RoadTypeObj(rt).EPCost)
                        ' Marked where BuildInfra changes something: a river's missing bridge, a
                        ' missing road, or (no river) the upgrade of a RuleVar(821) road.
                        If (river > -1 And Not game.Data.MapObj(map).HexObj(x, y).Bridge(side)) Or road = -1 Or (river = -1 And rt > -1 And rt <> road) Then
                            If ep >= cost Then game.EditObj.TempValue(map).Value(n.x, n.y) = 0
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    '##################################################################################################
    ' Anti-supply (interdiction of supply and transfers)
    ' Along the line of hexes from source to target, every subformation of a regime at war with the
    ' source hex's owner whose AntiSupplyRange reaches a line hex adds its Qty in percent of loss;
    ' on a sea hex next to a hostile port that is multiplied by RuleVar(303).
    '##################################################################################################

    ''' <summary>
    ''' The hexes of a straight line from (x1, y1) to (x2, y2): each step goes to the neighbour
    ''' nearest the target. The start hex is left out, the target included.
    ''' </summary>
    Private Function HexLine(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map As Integer) As CoordList
        Dim lst As New CoordList
        Dim cx, cy, d, best, bestdist, dist, steps As Integer
        Dim c As Coordinate
        cx = x1 : cy = y1
        Do While (cx <> x2 Or cy <> y2) And steps < 1000
            best = 0
            bestdist = 99999
            For d = 1 To 6
                c = HexNeighbourSameMap(cx, cy, map, d)
                If c.onmap Then
                    dist = Distance(c.x, c.y, map, x2, y2, map, 99999)
                    If dist < bestdist Then
                        bestdist = dist
                        best = d
                    End If
                End If
            Next
            If best = 0 Then Exit Do
            c = HexNeighbourSameMap(cx, cy, map, best)
            cx = c.x : cy = c.y
            lst.AddCoord(cx, cy, map)
            steps += 1
        Loop
        Return lst
    End Function

    ''' <summary>
    ''' Lists every anti-supply subformation of a regime at war with friendreg that reaches a hex
    ''' of the line: Id = unit, Data1 = subformation, Weight = its anti-supply points on that hex.
    ''' </summary>
    Private Function AntiSupplySources(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, ByVal friendreg As Integer) As SimpleList
        Dim lst As New SimpleList
        Dim line As CoordList
        Dim i, u, j, sf, tp, dist, pts, d As Integer
        Dim multi As Single
        Dim c As Coordinate
        If map1 <> map2 Or x1 < 0 Or x2 < 0 Or friendreg < 0 Then Return lst
        line = HexLine(x1, y1, x2, y2, map1)
        For i = 0 To line.counter
            multi = 1
            If game.Data.LandscapeTypeObj(game.Data.MapObj(map1).HexObj(line.coord(i).x, line.coord(i).y).LandscapeType).IsSea Then
                For d = 1 To 6
                    c = HexNeighbourSameMap(line.coord(i).x, line.coord(i).y, map1, d)
                    If c.onmap Then
                        If IsHexPort(c.x, c.y, map1) And IsHostileNotSelf(friendreg, game.Data.MapObj(map1).HexObj(c.x, c.y).Regime) Then multi = game.Data.RuleVar(303)
                    End If
                Next
            End If
            For u = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(u).X > -1 And game.Data.UnitObj(u).Map = map1 Then
                    If IsHostileNotSelf(friendreg, game.Data.UnitObj(u).Regime) Then
                        dist = -1
                        For j = 0 To game.Data.UnitObj(u).SFCount
                            sf = game.Data.UnitObj(u).SFList(j)
                            tp = game.Data.SFObj(sf).Type
                            If game.Data.SFTypeObj(tp).AntiSupplyRange > 0 Then
                                If dist = -1 Then dist = Distance(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, map1, line.coord(i).x, line.coord(i).y, map1, 99)
                                If dist <= game.Data.SFTypeObj(tp).AntiSupplyRange Then
                                    pts = CInt(game.Data.SFObj(sf).Qty * multi)
                                    If pts > 0 Then lst.Add(u, pts, sf, 0, 0, 0, 0, True)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        Next
        Return lst
    End Function

    ''' <summary>
    ''' The percentage (0 to 100) of supply or troops lost between (x1, y1) and (x2, y2) to enemy
    ''' anti-supply subformations, for the owner of the source hex.
    ''' </summary>
    Public Function GetAntiSupply(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        Dim lst As SimpleList
        Dim i, total, friendreg As Integer
        If x1 < 0 Or x2 < 0 Then Return 0
        friendreg = game.Data.MapObj(map1).HexObj(x1, y1).Regime
        If friendreg = -1 Then friendreg = game.Data.Turn
        lst = AntiSupplySources(x1, y1, map1, x2, y2, map2, friendreg)
        For i = 0 To lst.Counter
            total += lst.Weight(i)
        Next
        If total > 100 Then total = 100
        Return total
    End Function

    ''' <summary>
    ''' Books losses between (x1, y1) and (x2, y2) to the anti-supply units that caused them: lost
    ''' supply, and qty of subformation type sftype (-1 or qty 0 = none). Each source gets its share
    ''' by anti-supply points as SupplyKilled and PowerPointsKilled on its hex and in its regime's
    ''' SASKilled; the turn regime books the whole loss as SupplyLost and PowerPointsLost on the
    ''' target hex.
    ''' </summary>
    Public Sub SetAntiSupplyKills(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, ByVal supplylost As Integer, ByVal sftype As Integer, ByVal qty As Integer)
        Dim lst As SimpleList
        Dim i, total, u, r, pp, friendreg As Integer
        Dim share As Single
        If x1 < 0 Or x2 < 0 Then Exit Sub
        friendreg = game.Data.Turn
        pp = 0
        If sftype > -1 And qty > 0 Then pp = CInt(game.Data.SFTypeObj(sftype).PowerPts * qty)
        lst = AntiSupplySources(x1, y1, map1, x2, y2, map2, friendreg)
        For i = 0 To lst.Counter
            total += lst.Weight(i)
        Next
        If total = 0 Then Exit Sub
        For i = 0 To lst.Counter
            u = lst.Id(i)
            r = game.Data.UnitObj(u).Regime
            share = lst.Weight(i) / total
            With game.Data.MapObj(game.Data.UnitObj(u).Map).HexObj(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y)
                .SupplyKilled(r) += CInt(supplylost * share)
                .PowerPointsKilled(r) += CInt(pp * share)
            End With
            ' AddSFType grows SASKilled only after round 0, so it can be short of the types.
            If game.Data.RegimeObj(r).SASKilled.GetUpperBound(0) < game.Data.SFTypeCounter Then ReDim Preserve game.Data.RegimeObj(r).SASKilled(game.Data.SFTypeCounter)
            game.Data.RegimeObj(r).SASKilled(game.Data.SFObj(lst.Data1(i)).Type) += CInt((supplylost + qty) * share)
        Next
        If friendreg > -1 Then
            game.Data.MapObj(map2).HexObj(x2, y2).SupplyLost(friendreg) += supplylost
            game.Data.MapObj(map2).HexObj(x2, y2).PowerPointsLost(friendreg) += pp
        End If
    End Sub

End Class
