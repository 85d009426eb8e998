Option Strict Off
Option Explicit On


Partial Public Class NewAIClass
	
	Function AutoFindLocationForLocType(ByVal loctyp As Integer) As Coordinate
		' BestMoveX stays -1 until a suitable hex is found, and the end of the function uses that
		' to report failure.
		Dim BestMoveX As Integer
		Dim BestMoveY As Integer
		Dim BestValue As Integer
        
        BestMoveX = - 1
        ' Every score is at least 0, so this starting value lets the first suitable hex always
        ' become the best.
        BestValue = - 9999
		
        Dim x, y, d As Integer
        Dim tr As Coordinate
        Dim Movecost, Nowsx, Nowsy, I, ThisLocType As Integer

        Dim Moveable, Restarted As Integer
        Dim Suitable As Boolean
		
        ' VB array bounds are inclusive upper bounds, so this covers indexes 0 to MapWidth and 0
        ' to MapHeight, matching every loop below.
        Dim a(game.Data.MapObj (0).MapWidth, game.Data.MapObj (0).MapHeight) As Integer
		
		
		game.HandyFunctionsObj.RedimTempValue (0)
		
		
		' Setting up the initial values for this search.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                
                ' Unowned land keeps the default 0, so only owned hexes and unowned sea start with
                ' a score.
                If game.Data.MapObj(0).HexObj(x, y).Regime > - 1 Then
                    If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(x, y).Regime) = True Then
                        ' High value for foreign territory
                        a(x, y) = 1000
                    ElseIf game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(x, y).Regime, False) = True Then
                        ' Own territory gets a lower value than the allies' territory
                        If game.Data.Turn = game.Data.MapObj(0).HexObj(x, y).Regime Then
                            a(x, y) = 0
                        Else
                            a(x, y) = 100
                        End If
                    Else
                        ' Neither hostile nor allied regime
                        a(x, y) = 300
                    End If
                ElseIf game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea = True Then
                    a(x, y) = 100
                End If
            Next y
        Next x

		' Creating the distance function
		Moveable = 1
		Restarted = 0
		' The loop stops once a full pass changes nothing, or after 999 passes.
		Do While Moveable = 1 And Restarted < 999
			Restarted = Restarted + 1
			Moveable = 0
            
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    
                    For d = 1 To 6
                        tr = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d)
                        If tr.OnMap Then
                            ' Each hex gives its neighbours at least half its score, rounded down,
                            ' so the pull of hostile ground fades with distance. For example, a
                            ' hostile hex of 1000 makes its neighbour 500, the next ring 250, then
                            ' 125, 62, 31 and so on. Scores only ever rise, so repeated passes
                            ' settle.
                            If a(tr.X, tr.Y) < Int(a(x, y) / 2) Then
                                a(tr.X, tr.Y) = CInt(Int(a(x, y) / 2))
                                Moveable = 1
                            End If
                        End If
                    Next d
                Next y
            Next x
		Loop 
		
		' Now search for the hex with the best value and that fulfills the building requirements
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                
                Moveable = 0

                ' Only empty hexes of the current regime are considered, and own hexes are seeded
                ' at 0, so their score comes entirely from nearby foreign, allied or sea hexes.
                If game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn AndAlso game.Data.MapObj(0).HexObj(x, y).Location = - 1 Then

                    ' Found a location that could be suitable. First check ground type
                    I = game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).BuildGround
                    ' A port type also needs the hex to touch the sea; other types only need the
                    ' landscape's build ground to be allowed.
                    If game.Data.LocTypeObj(loctyp).BuildgroundType(I) AndAlso (game.HandyFunctionsObj.IsHexNextToSea(x, y, 0) Or Not game.Data.LocTypeObj(loctyp).IsPort) Then

                        Suitable = True

                        ' Then check proximity of other locations
                        For Nowsx = 0 To game.Data.MapObj(0).MapWidth
                            For Nowsy = 0 To game.Data.MapObj(0).MapHeight

                                ' The candidate hex has no location, so it is never checked
                                ' against itself.
                                I = game.Data.MapObj(0).HexObj(Nowsx, Nowsy).Location
                                If I > - 1 Then
									ThisLocType = game.Data.LocTypeObj(game.Data.LocObj(I).Type).LocTypeGroup
									
                                    Movecost = game.HandyFunctionsObj.Distance(x, y, 0, Nowsx, Nowsy, 0, 9999)
									' A MinDistance of -1 means this location type has no spacing
									' rule against that group.
									If game.Data.LocTypeObj(loctyp).MinDistance(ThisLocType) > - 1 Then
										
										' For example, with MinDistance 3, a location 2 hexes away
										' rejects the candidate, while one 3 hexes away does not.
										If game.Data.LocTypeObj(loctyp).MinDistance(ThisLocType) > Movecost Then
											Suitable = False
										End If
										
									End If

								End If

                            Next Nowsy
                        Next Nowsx

                        If game.Data.LocTypeObj(loctyp).SlotType > - 1 Then
                            ' When the type has a slot type, the hex's area code in that slot must
                            ' exactly equal the required slot value.
                            If game.Data.MapObj(0).HexObj(x, y).AreaCode(game.Data.LocTypeObj(loctyp).SlotType) <> game.Data.LocTypeObj(loctyp).SlotValue Then
                                Suitable = False
                            End If
                        End If
				
                        If Suitable = True Then
                            Moveable = 1
                            ' Strictly greater keeps the first hex found on ties, meaning the
                            ' lowest x, then the lowest y.
                            If a(x, y) > BestValue Then
                                BestValue = a(x, y)
                                BestMoveX = x
                                BestMoveY = y
                            End If
					
                        End If
				
                    End If
			
		        End If

		        ' Every hex is written, so the scratch layer ends with 1 on each suitable hex and
		        ' 0 everywhere else.
		        If Moveable = 1 Then
                    game.EditObj.TempValue(0).Value(x, y) = 1
                Else
                    game.EditObj.TempValue(0).Value(x, y) = 0
		        End If
			
            Next y
        Next x

        tr.X = BestMoveX
        tr.Y = BestMoveY
        tr.Map = 0

        If BestMoveX = - 1 Then
            tr.OnMap = False
            ' BestMoveY was never set on this path, so it is forced to -1 to match X.
            tr.Y = - 1
        Else
            tr.OnMap = True
        End If

        AutoFindLocationForLocType = tr
		
	End Function
	
End Class
