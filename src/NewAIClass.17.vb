Option Strict Off
Option Explicit On

Partial Public Class NewAIClass

	''' <summary>
	''' The walks below rely on each MakeMovePrediction2 call leaving predecessor links in
	''' game.EditObj.TempCameFrom(0), since every route is read by stepping back from its target.
	''' </summary>
	Public Sub MakeAdvanceAxisMatrix()
		Dim visited(,) As Integer
		Dim count As Integer
		Dim x, y, dirNo, changed, hq, stepNo As Integer
		Dim fromLoc As Coordinate
		' x = -1 marks "no segment chosen". The later weighting blocks test fromLoc.x and toLoc.x
		' to decide whether any route pair was ever assigned.
		fromLoc.x = -1
		Dim toLoc As Coordinate
		toLoc.x = -1
		hq = GetGroupHQ(OpGroup)
		Dim cur, stopLoc As Coordinate
		stopLoc.onmap = False

		' The bounds run inclusive to MapWidth and MapHeight, so every grid must be sized for
		' that.
		For x = 0 To game.Data.MapObj(0).MapWidth
			For y = 0 To game.Data.MapObj(0).MapHeight
				AdvanceAxisMatrix(x, y) = -1
				FullAdvanceMatrix(x, y) = 0
				ptemp(x, y) = 0
				ptemp2(x, y) = 0
			Next
		Next

		' Any area number above AreaCount aborts before any route is traced, leaving all grids in
		' their reset state.
		If game.Data.UnitObj(hq).AIDefend > AreaCount Then Exit Sub
		If game.Data.UnitObj(hq).AIFallback > AreaCount Then Exit Sub
		If game.Data.UnitObj(hq).AIAttack > AreaCount Then Exit Sub
		If game.Data.UnitObj(hq).AIFollowup > AreaCount Then Exit Sub

		' Fallback to defend runs first, then defend to attack, then attack to follow-up. Each
		' segment marks its hexes with 0, including its target but not its start hex.
		If game.Data.UnitObj(hq).AIFallback > -1 And game.Data.UnitObj(hq).AIDefend > -1 Then
			fromLoc = AreaCenter(game.Data.UnitObj(hq).AIFallback)
			toLoc = AreaCenter(game.Data.UnitObj(hq).AIDefend)
			If fromLoc.onmap And toLoc.onmap Then
				game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), fromLoc.x, fromLoc.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, False, False, False, -1, toLoc.x, toLoc.y, 0, 0, 9999, -1, 0)
				cur = toLoc
				stopLoc = toLoc
				AdvanceAxisMatrix(cur.x, cur.y) = 0
				cur = game.EditObj.TempCameFrom(0).Value(cur.x, cur.y)
				' The walk ends either at the start hex or at a hex with no off-map predecessor,
				' so a target the prediction never reached gives a short or empty trail.
				While cur.onmap And Not (cur.x = fromLoc.x And cur.y = fromLoc.y)
					AdvanceAxisMatrix(cur.x, cur.y) = 0
					cur = game.EditObj.TempCameFrom(0).Value(cur.x, cur.y)
				End While
			End If
		End If

		If game.Data.UnitObj(hq).AIDefend > -1 And game.Data.UnitObj(hq).AIAttack > -1 Then
			fromLoc = AreaCenter(game.Data.UnitObj(hq).AIDefend)
			toLoc = AreaCenter(game.Data.UnitObj(hq).AIAttack)
			If fromLoc.onmap And toLoc.onmap Then
				game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), fromLoc.x, fromLoc.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, False, False, False, -1, toLoc.x, toLoc.y, 0, 0, 9999, -1, 0)
				cur = toLoc
				stopLoc = toLoc
				AdvanceAxisMatrix(cur.x, cur.y) = 0
				cur = game.EditObj.TempCameFrom(0).Value(cur.x, cur.y)
				While cur.onmap And Not (cur.x = fromLoc.x And cur.y = fromLoc.y)
					AdvanceAxisMatrix(cur.x, cur.y) = 0
					cur = game.EditObj.TempCameFrom(0).Value(cur.x, cur.y)
				End While
			End If
		End If

		' The attack to follow-up leg is traced only when the attack area's centre hex has a
		' regime other than -1.
		If game.Data.UnitObj(hq).AIAttack > -1 And game.Data.UnitObj(hq).AIFollowup > -1 AndAlso game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(hq).AIAttack).x, AreaCenter(game.Data.UnitObj(hq).AIAttack).y).Regime <> -1 Then
			fromLoc = AreaCenter(game.Data.UnitObj(hq).AIAttack)
			toLoc = AreaCenter(game.Data.UnitObj(hq).AIFollowup)
			If fromLoc.onmap And toLoc.onmap Then
				game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), fromLoc.x, fromLoc.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, False, False, False, -1, toLoc.x, toLoc.y, 0, 0, 9999, -1, 0)
				cur = toLoc
				stopLoc = toLoc
				AdvanceAxisMatrix(cur.x, cur.y) = 0
				cur = game.EditObj.TempCameFrom(0).Value(cur.x, cur.y)
				While cur.onmap And Not (cur.x = fromLoc.x And cur.y = fromLoc.y)
					AdvanceAxisMatrix(cur.x, cur.y) = 0
					cur = game.EditObj.TempCameFrom(0).Value(cur.x, cur.y)
				End While
			End If
		End If

		' fromLoc and toLoc still hold the last pair assigned above, so the weighting uses the
		' latest segment whose two areas were both set.
		If fromLoc.x > -1 And toLoc.x > -1 Then
			' The route is predicted in reverse, from toLoc to fromLoc, so stepping back from
			' fromLoc reaches toLoc. This pass only counts hexes; writing 0 changes nothing after
			' the reset.
			game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), toLoc.x, toLoc.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, True, False, False, -1, fromLoc.x, fromLoc.y, 0, 0, 9999, -1, 0)
			cur = fromLoc
			FullAdvanceMatrix(cur.x, cur.y) = 0
			count += 1
			cur = game.EditObj.TempCameFrom(0).Value(cur.x, cur.y)
			While cur.onmap And Not (cur.x = toLoc.x And cur.y = toLoc.y)
				FullAdvanceMatrix(cur.x, cur.y) = 0
				count += 1
				cur = game.EditObj.TempCameFrom(0).Value(cur.x, cur.y)
			End While
			' A follow-up leg also counts the route from the defend area centre, or failing that
			' the group's CorpsLoc area, back to fromLoc.
			If game.Data.UnitObj(hq).AIAttack > -1 And game.Data.UnitObj(hq).AIFollowup > -1 AndAlso game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(hq).AIAttack).x, AreaCenter(game.Data.UnitObj(hq).AIAttack).y).Regime <> -1 Then
				cur.x = -1
				If game.Data.UnitObj(hq).AIDefend > -1 Then
					cur = AreaCenter(game.Data.UnitObj(hq).AIDefend)
				ElseIf CorpsLoc(OpGroup) > -1 Then
					cur = AreaCenter(CorpsLoc(OpGroup))
				End If
				If cur.x > -1 Then
					game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), fromLoc.x, fromLoc.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, True, False, False, -1, cur.x, cur.y, 0, 0, 9999, -1, 0)
					FullAdvanceMatrix(cur.x, cur.y) = 0
					count += 1
					cur = game.EditObj.TempCameFrom(0).Value(cur.x, cur.y)
					While cur.onmap And Not (cur.x = fromLoc.x And cur.y = fromLoc.y)
						FullAdvanceMatrix(cur.x, cur.y) = 0
						count += 1
						cur = game.EditObj.TempCameFrom(0).Value(cur.x, cur.y)
					End While
				End If
			End If
		End If

		If fromLoc.x > -1 And toLoc.x > -1 Then
			' Weights start at the hex count plus 3. For example, with 5 counted hexes, toLoc gets
			' 8, the next hex back gets 7, and so on down toward fromLoc.
			count += 3
			game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), fromLoc.x, fromLoc.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, True, False, False, -1, toLoc.x, toLoc.y, 0, 0, 9999, -1, 0)
			cur = toLoc
			FullAdvanceMatrix(cur.x, cur.y) = count
			count -= 1
			cur = game.EditObj.TempCameFrom(0).Value(cur.x, cur.y)
			While cur.onmap And Not (cur.x = fromLoc.x And cur.y = fromLoc.y)
				FullAdvanceMatrix(cur.x, cur.y) = count
				count -= 1
				cur = game.EditObj.TempCameFrom(0).Value(cur.x, cur.y)
			End While
			' The descending count carries on along the route from the defend or corps centre.
			' fromLoc gets the next value and each hex toward stopLoc gets one less.
			If game.Data.UnitObj(hq).AIAttack > -1 And game.Data.UnitObj(hq).AIFollowup > -1 AndAlso game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(hq).AIAttack).x, AreaCenter(game.Data.UnitObj(hq).AIAttack).y).Regime <> -1 Then
				cur.x = -1
				If game.Data.UnitObj(hq).AIDefend > -1 Then
					cur = AreaCenter(game.Data.UnitObj(hq).AIDefend)
				ElseIf CorpsLoc(OpGroup) > -1 Then
					cur = AreaCenter(CorpsLoc(OpGroup))
				End If
				If cur.x > -1 Then
					game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), cur.x, cur.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, True, False, False, -1, fromLoc.x, fromLoc.y, 0, 0, 9999, -1, 0)
					stopLoc = cur
					cur = fromLoc
					FullAdvanceMatrix(cur.x, cur.y) = count
					count -= 1
					cur = game.EditObj.TempCameFrom(0).Value(cur.x, cur.y)
					While cur.onmap And Not (stopLoc.x = cur.x And stopLoc.y = cur.y)
						FullAdvanceMatrix(cur.x, cur.y) = count
						count -= 1
						cur = game.EditObj.TempCameFrom(0).Value(cur.x, cur.y)
					End While
				End If
			End If
		End If

		' Each hex with a positive value spreads 75 percent of it to neighbours that are unvisited
		' and not yet positive. It then becomes visited, so it spreads once only.
		changed = 1
		ReDim visited(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
		While changed = 1
			changed = 0
			For x = 0 To game.Data.MapObj(0).MapWidth
				For y = 0 To game.Data.MapObj(0).MapHeight
					If visited(x, y) = 0 AndAlso FullAdvanceMatrix(x, y) > 0 Then
						For dirNo = 1 To 6
							fromLoc = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dirNo)
							' CInt rounds halves to even, so 8 gives 6, 6 gives 4 (from 4.5) and 4
							' gives 3. A neighbour already positive is never raised, so the first
							' hex in scan order to reach it fixes its value.
							If fromLoc.onmap AndAlso (visited(fromLoc.x, fromLoc.y) = 0 And FullAdvanceMatrix(fromLoc.x, fromLoc.y) <= 0) AndAlso CInt(FullAdvanceMatrix(x, y) * 0.75) > FullAdvanceMatrix(fromLoc.x, fromLoc.y) Then
								FullAdvanceMatrix(fromLoc.x, fromLoc.y) = CInt(FullAdvanceMatrix(x, y) * 0.75)
								changed = 1
							End If
						Next
						visited(x, y) = 1
					End If
				Next
			Next
		End While

		' An axis hex stays only if SupplyMatrixReal there is below RuleVar(53). Dropped hexes go
		' back to -1 but keep ptemp2 = 1, so the ranking wave can still cross them.
		For x = 0 To game.Data.MapObj(0).MapWidth
			For y = 0 To game.Data.MapObj(0).MapHeight
				ptemp(x, y) = 0
				If AdvanceAxisMatrix(x, y) > -1 Then
					If SupplyMatrixReal(x, y) < game.Data.RuleVar(53) Then
						ptemp(x, y) = 1
						ptemp2(x, y) = 1
					Else
						AdvanceAxisMatrix(x, y) = -1
						ptemp2(x, y) = 1
					End If
				End If
			Next
		Next

		' Wave steps 1 to 4 run. Hexes at the current step pass step + 1 to route neighbours not
		' yet reached, and the loop stops early once a step reaches no new hex.
		stepNo = 0
		Do
			changed = 0
			stepNo += 1
			For x = 0 To game.Data.MapObj(0).MapWidth
				For y = 0 To game.Data.MapObj(0).MapHeight
					If ptemp(x, y) = stepNo Then
						For dirNo = 1 To 6
							fromLoc = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dirNo)
							If fromLoc.onmap And ptemp(fromLoc.x, fromLoc.y) = 0 And ptemp2(fromLoc.x, fromLoc.y) = 1 Then
								ptemp(fromLoc.x, fromLoc.y) = stepNo + 1
								' The rank goes on the hex that expands, not on the one reached. A
								' supply-dropped hex the wave passes through therefore gets a rank
								' again, while an on-route hex with no unreached route neighbour
								' keeps 0.
								AdvanceAxisMatrix(x, y) = stepNo
								changed = 1
							End If
						Next
					End If
				Next
			Next
		Loop While changed = 1 And stepNo < 4
	End Sub
End Class
