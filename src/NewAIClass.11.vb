Option Strict Off
Option Explicit On

Partial Public Class NewAIClass
	
	'Arrays holding stragetic relevance for all areas
	
	
	
	''' <summary>
	''' Averages the road type 0 move cost over the group's non-HQ, theater 0 units, adding 10 per
	''' unit off friendly territory, and returns Int(100 / average). For costs 20 and 30 on friendly
	''' ground the average is 25, giving 4. For 30 and 40 on hostile ground it is 35, giving 2.
	''' Returns 0 when no unit matches.
	''' </summary>
	Public Function GetAverageHexSpeedofCorpsUnit(ByVal grp As Integer, ByVal friendlyter As Boolean) As Integer
		Dim unitCount, unitNr, moveType As Integer
		Dim totalCost As Integer = 0
		unitCount = 0
		For unitNr = 0 To game.Data.UnitCounter
			If game.Data.UnitObj(unitNr).PreDef = -1 AndAlso game.Data.UnitObj(unitNr).AIGroup = grp AndAlso game.Data.UnitObj(unitNr).TempTheater = 0 AndAlso Not game.Data.UnitObj(unitNr).IsHQ Then
				moveType = game.Data.UnitObj(unitNr).TempType
				moveType = game.Data.SFTypeObj(moveType).MoveType
				totalCost = totalCost + game.Data.RoadTypeObj(0).MoveCostOverrule(moveType)
				If Not friendlyter Then
					totalCost = totalCost + 10
				End If
				unitCount = unitCount + 1
			End If
		Next
		If unitCount = 0 Then
			Return 0
		End If
		' CInt rounds halves to even, so an average of 22.5 becomes 22 before the division.
		totalCost = CInt(totalCost / unitCount)
		Return CInt(Int(100 / totalCost))
	End Function
	
	''' <summary>
	''' Sums unit power per move type (0 to 99) over the group's non-HQ, theater 0 units and returns
	''' the type with the largest total. Because the test is a strict greater-than, ties go to the
	''' lower type number. When no type has positive power, 3 is returned.
	''' </summary>
	Public Function GetAverageMoveTypeCorpsUnit(ByVal grp As Integer) As Integer
		Dim bestPower, unitNr, moveType As Integer
		Dim bestType As Integer = 0
		bestPower = 0
		Dim powerPerType(99) As Integer
		For unitNr = 0 To game.Data.UnitCounter
			If game.Data.UnitObj(unitNr).PreDef = -1 AndAlso game.Data.UnitObj(unitNr).AIGroup = grp AndAlso game.Data.UnitObj(unitNr).TempTheater = 0 AndAlso Not game.Data.UnitObj(unitNr).IsHQ Then
				moveType = game.Data.UnitObj(unitNr).TempType
				moveType = game.Data.SFTypeObj(moveType).MoveType
				powerPerType(moveType) = powerPerType(moveType) + GetUnitPower(unitNr, True, -1, -1, -1, -1, False, 10.0F, False, False, False)
			End If
		Next
		bestType = -1
		For unitNr = 0 To 99
			If powerPerType(unitNr) > bestPower Then
				bestPower = powerPerType(unitNr)
				bestType = unitNr
			End If
		Next
		If bestType = -1 Then
			bestType = 3
		End If
		Return bestType
	End Function
	
	''' <summary>
	''' Applies the same cost formula as GetAverageHexSpeedofCorpsUnit to a single unit. Returns 0
	''' when the unit is outside theater 0 or its TempType is negative.
	''' </summary>
	Public Function GetHexSpeedofUnit(ByVal i As Integer, ByVal friendlyter As Boolean) As Integer
		Dim unitCount, moveType As Integer
		Dim totalCost As Integer = 0
		unitCount = 0
		If game.Data.UnitObj(i).TempTheater = 0 Then
			moveType = game.Data.UnitObj(i).TempType
			If moveType > -1 Then
				moveType = game.Data.SFTypeObj(moveType).MoveType
				totalCost = totalCost + game.Data.RoadTypeObj(0).MoveCostOverrule(moveType)
				If Not friendlyter Then
					totalCost = totalCost + 10
				End If
				unitCount = unitCount + 1
			End If
		End If
		If unitCount = 0 Then
			Return 0
		End If
		totalCost = CInt(totalCost / unitCount)
		Return CInt(Int(100 / totalCost))
	End Function
	
	''' <summary>
	''' True when some sea from 1 to SeaCount borders both areas. Sea index 0 is never checked.
	''' </summary>
	Public Function AreaSeaConnect(ByVal nr As Integer, ByVal nr2 As Integer) As Boolean
		Dim seaNr As Integer
		For seaNr = 1 To SeaCount
			If SeaBorder(seaNr, nr) > 0 And SeaBorder(seaNr, nr2) > 0 Then
				Return True
			End If
		Next
		Return False
	End Function
	
	''' <summary>
	''' Returns the first sea, in index order, that borders both areas, or -1 when none does.
	''' </summary>
	Public Function AreaSeaConnectSeaNumber(ByVal nr As Integer, ByVal nr2 As Integer) As Integer
		Dim seaNr As Integer
		For seaNr = 1 To SeaCount
			If SeaBorder(seaNr, nr) > 0 And SeaBorder(seaNr, nr2) > 0 Then
				Return seaNr
			End If
		Next
		Return -1
	End Function
	
	''' <summary>
	''' Runs two floods from every non-current regime's supply sources. The first labels areas in
	''' StrLandEnemySupply by how supply reached them, by land or over a numbered sea. The second
	''' sets EnemySupply to 1 for areas reachable through narrow borders or shared seas. The method
	''' then weakens enemy presence in areas left without supply.
	''' </summary>
	Public Sub GetStrategyScore_EnemySupply()
		Dim neighbour, changed, stepNr As Integer
		' Only EnemySupply is resized here. atemp, atemp2, StrLandEnemySupply and EnemySupplyGone
		' must already reach index AreaCount.
		If EnemySupply.GetUpperBound(0) <= AreaCount Then
			ReDim Preserve EnemySupply(AreaCount)
		End If
		Dim enemyRegime, idx, area, regNr, sourceArea As Integer
		For area = 0 To AreaCount
			atemp(area) = 0
			atemp2(area) = 0
			StrLandEnemySupply(area) = 0
			EnemySupply(area) = 0
		Next
		For regNr = 0 To game.Data.RegimeCounter
			' Every regime other than the one whose turn it is counts as enemy. atemp2 is not
			' cleared between regimes, so an area already reached for one regime is not reached
			' again for the next.
			If GetRegime(regNr) <> GetGameDataTurn() Then
				OpGroup = -1
				enemyRegime = GetRegime(regNr)
				If game.Data.RuleVar(335) > 0 Then
					changed = 0
					For idx = 0 To 3
						' With RuleVar(335) set, up to four source records of four slots each
						' start at that index. Slot +0 and slot +1 give the hex x and y, and slot
						' +3 must be positive for the record to count. A source is used only if
						' the enemy regime owns its area.
						If game.Data.RegimeObj(enemyRegime).RegimeSlot(CInt(game.Data.RuleVar(335) + 3 + idx * 4)) > 0 And game.Data.RegimeObj(enemyRegime).RegimeSlot(CInt(game.Data.RuleVar(335) + 0 + idx * 4)) > -1 Then
							sourceArea = AreaMatrixWide(game.Data.RegimeObj(enemyRegime).RegimeSlot(CInt(game.Data.RuleVar(335) + 0 + idx * 4)), game.Data.RegimeObj(enemyRegime).RegimeSlot(CInt(game.Data.RuleVar(335) + 1 + idx * 4)))
							If sourceArea > 0 AndAlso GetRegime(AreaOwner(sourceArea)) = enemyRegime Then
								changed = 1
								atemp2(sourceArea) = 1
								StrLandEnemySupply(sourceArea) = 9999
							End If
							stepNr = 0
						End If
					Next
				Else
					For area = 0 To AreaCount
						If IsAreaSupplySource(area, regNr) Then
							changed = 1
							atemp2(area) = 1
							StrLandEnemySupply(area) = 9999
						End If
					Next
				End If
				stepNr = 0
				' Breadth-first flood by levels. Areas whose atemp2 equals stepNr expand to their
				' neighbours, which receive stepNr + 1. The loop stops when a whole level adds
				' nothing.
				Do While changed = 1
					changed = 0
					stepNr = stepNr + 1
					For area = 1 To AreaCount
						If atemp2(area) = stepNr Then
							For idx = 0 To AreaSupplyBorderCount(area)
								If AreaSupplyBorder(area, idx) > 0 And Not (area = AreaSupplyBorder(area, idx)) Then
									neighbour = AreaSupplyBorder(area, idx)
									' And binds tighter than Or. A neighbour is therefore taken if
									' it is enemy-owned and not yet reached, or if it already
									' carries a label between 1 and 9998 that differs from this
									' area's. The label of the current area is copied onto the
									' neighbour.
									If GetRegime(AreaOwner(neighbour)) = enemyRegime And atemp2(neighbour) = 0 Or StrLandEnemySupply(neighbour) < 9999 And StrLandEnemySupply(neighbour) > 0 And Not (StrLandEnemySupply(neighbour) = StrLandEnemySupply(area)) Then
										atemp2(neighbour) = atemp2(area) + 1
										changed = 1
										StrLandEnemySupply(neighbour) = StrLandEnemySupply(area)
									End If
								End If
								' Sea hops start only from areas labelled 9999, that is, supplied
								' over land. If area 4 has 9999 and its empty land slot has sea
								' neighbour 9 sharing sea 3, area 9 gets label 3.
								If AreaSupplyBorder(area, idx) = 0 And AreasupplyborderSea(area, idx) > 0 And StrLandEnemySupply(area) = 9999 And Not (area = AreasupplyborderSea(area, idx)) Then
									neighbour = AreasupplyborderSea(area, idx)
									If GetRegime(AreaOwner(neighbour)) = enemyRegime And atemp2(neighbour) = 0 Then
										atemp2(neighbour) = atemp2(area) + 1
										changed = 1
										StrLandEnemySupply(neighbour) = AreaSeaConnectSeaNumber(area, neighbour)
									End If
								End If
							Next
						End If
					Next
				Loop
			End If
		Next
		For area = 0 To AreaCount
			atemp(area) = 0
			atemp2(area) = 0
			EnemySupply(area) = 0
		Next
		' Second flood, which yields plain 0/1 supply. A neighbour from AreaSupplyBorderEither is
		' taken only through a narrow border or a shared sea, and only if the enemy regime owns
		' it.
		For regNr = 0 To game.Data.RegimeCounter
			If game.Data.Turn <> regNr Then
				OpGroup = -1
				enemyRegime = GetRegime(regNr)
				If game.Data.RuleVar(335) > 0 Then
					changed = 0
					For idx = 0 To 3
						If game.Data.RegimeObj(enemyRegime).RegimeSlot(CInt(game.Data.RuleVar(335) + 3 + idx * 4)) > 0 And game.Data.RegimeObj(enemyRegime).RegimeSlot(CInt(game.Data.RuleVar(335) + 0 + idx * 4)) > -1 Then
							sourceArea = AreaMatrixWide(game.Data.RegimeObj(enemyRegime).RegimeSlot(CInt(game.Data.RuleVar(335) + 0 + idx * 4)), game.Data.RegimeObj(enemyRegime).RegimeSlot(CInt(game.Data.RuleVar(335) + 1 + idx * 4)))
							If sourceArea > 0 AndAlso GetRegime(AreaOwner(sourceArea)) = enemyRegime Then
								changed = 1
								atemp2(sourceArea) = 1
								EnemySupply(sourceArea) = 1
							End If
							stepNr = 0
						End If
					Next
				ElseIf game.Data.Turn <> regNr Then
					For area = 0 To AreaCount
						If IsAreaSupplySource(area, regNr) Then
							changed = 1
							atemp2(area) = 1
							EnemySupply(area) = 1
						End If
					Next
				End If
				stepNr = 0
				Do While changed = 1
					changed = 0
					stepNr = stepNr + 1
					For area = 1 To AreaCount
						If atemp2(area) = stepNr Then
							For idx = 0 To AreaSupplyBorderCount(area)
								neighbour = AreaSupplyBorderEither(area, idx)
								If (AreaNarrowBorder(area, neighbour) > 0 Or AreaSeaConnect(area, neighbour)) And Not (area = neighbour) AndAlso (GetRegime(AreaOwner(neighbour)) = enemyRegime And atemp2(neighbour) = 0) Then
									atemp2(neighbour) = atemp2(area) + 1
									changed = 1
									EnemySupply(neighbour) = 1
								End If
							Next
						End If
					Next
				Loop
			End If
		Next
		' An enemy-held area without supply is left alone on the first such pass. From the second
		' consecutive pass on, its AreaEnemy is halved on each call: 100 stays 100, then becomes
		' 50, then 25, then 12, because CInt rounds 12.5 to even.
		For area = 0 To AreaCount
			If AreaEnemy(area) > 0 Then
				If EnemySupply(area) = 0 Then
					EnemySupplyGone(area) = EnemySupplyGone(area) + 1
					If EnemySupplyGone(area) > 1 Then
						AreaEnemy(area) = CInt(0.5 * AreaEnemy(area))
					End If
				Else
					EnemySupplyGone(area) = 0
				End If
			End If
		Next
	End Sub
	
	''' <summary>
	''' Floods supply from the current regime's sources through narrow borders and shared seas into
	''' areas it owns, setting FriendlySupply to 1. When tround is positive, it then cuts the
	''' temporary strength of corps that stand outside supply.
	''' </summary>
	Public Sub GetStrategyScore_FriendlySupply(ByVal tround As Integer)
		Dim flag, stepNr As Integer
		Dim groupNr, idx, area, neighbour, sourceArea As Integer
		For area = 0 To AreaCount
			atemp(area) = 0
			atemp2(area) = 0
			FriendlySupply(area) = 0
		Next
		If game.Data.RuleVar(335) > 0 Then
			flag = 0
			For idx = 0 To 3
				If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(CInt(game.Data.RuleVar(335) + 3 + idx * 4)) > 0 AndAlso game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(CInt(game.Data.RuleVar(335) + 0 + idx * 4)) > -1 Then
					sourceArea = AreaMatrixWide(game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(CInt(game.Data.RuleVar(335) + 0 + idx * 4)), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(CInt(game.Data.RuleVar(335) + 1 + idx * 4)))
					' Sources use the same four-record slot layout as the enemy flood, and an area
					' counts only if the current regime owns it.
					If sourceArea > 0 AndAlso (sourceArea > 0 And GetRegime(AreaOwner(sourceArea)) = GetGameDataTurn()) Then
						flag = 1
						atemp2(sourceArea) = 1
						FriendlySupply(sourceArea) = 1
					End If
					stepNr = 0
				End If
			Next
		Else
			For area = 0 To AreaCount
				If IsAreaSupplySource(area, game.Data.Turn) Then
					flag = 1
					atemp2(area) = 1
					FriendlySupply(area) = 1
				End If
			Next
		End If
		Do While flag = 1
			flag = 0
			stepNr = stepNr + 1
			For area = 1 To AreaCount
				If atemp2(area) = stepNr Then
					For idx = 0 To AreaSupplyBorderCount(area)
						neighbour = AreaSupplyBorderEither(area, idx)
						If atemp2(neighbour) = 0 AndAlso ((AreaNarrowBorder(area, neighbour) > 0 Or AreaSeaConnect(area, neighbour)) And Not (area = neighbour)) AndAlso GetRegime(AreaOwner(neighbour)) = GetGameDataTurn() Then
							atemp2(neighbour) = atemp2(area) + 1
							flag = 1
							FriendlySupply(neighbour) = 1
						End If
					Next
				End If
			Next
		Loop
		' A corps outside supply whose positive target lies in supply is spared. For the others,
		' round 1 changes nothing, round 2 multiplies by 0.66, round 3 by 0.5 and later rounds by
		' 0.33, so 300 becomes 150 at round 3. Each call compounds on the previous value.
		If tround > 0 Then
			For groupNr = 0 To GroupCounter
				flag = 0
				If FriendlySupply(CorpsLoc(groupNr)) = 0 AndAlso CorpsTarget(groupNr) > 0 AndAlso FriendlySupply(CorpsTarget(groupNr)) = 1 Then
					flag = 1
				End If
				If flag = 0 Then
					If tround >= 2 Then
						If tround = 2 Then
							If FriendlySupply(CorpsLoc(groupNr)) = 0 Then
								CorpsTempStrength(groupNr) = CInt(CorpsTempStrength(groupNr) * 0.66)
							End If
						ElseIf tround = 3 Then
							If FriendlySupply(CorpsLoc(groupNr)) = 0 Then
								CorpsTempStrength(groupNr) = CInt(CorpsTempStrength(groupNr) * 0.5)
							End If
						ElseIf FriendlySupply(CorpsLoc(groupNr)) = 0 Then
							CorpsTempStrength(groupNr) = CInt(CorpsTempStrength(groupNr) * 0.33)
						End If
					End If
				ElseIf tround >= 3 AndAlso tround = 2 AndAlso FriendlySupply(CorpsLoc(groupNr)) = 0 Then
					CorpsTempStrength(groupNr) = CInt(CorpsTempStrength(groupNr) * 0.8)
				End If
			Next
		End If
	End Sub
	
	''' <summary>
	''' Applies the TempTroops entries built by GetStrategyScore_Prepare_TroopsPlace. Enemy areas
	''' gain troops, nearby own corps share reinforcements, and own areas with negative power
	''' receive StrAreaNegPow.
	''' </summary>
	Public Sub GetStrategyScore_TroopsPlace(ByVal round As Integer, ByVal makelog As Boolean)
		Dim area, groupNr, mapX, mapY, value, bestGroup, steps, sameCount, bestSteps, troopNr As Integer
		' StrAreaNegPow is cleared on every call. When attacking, each supplied enemy area gains
		' 40 entrenchment, capped at 200.
		For area = 1 To AreaCount
			StrAreaNegPow(area) = 0
			If AreaEnemy(area) > 0 And Attacker AndAlso EnemySupply(area) > 0 Then
				StrAreaEntrench(area) = StrAreaEntrench(area) + 40
				If StrAreaEntrench(area) > 200 Then
					StrAreaEntrench(area) = 200
				End If
			End If
		Next
		For troopNr = 0 To TempTroops.Counter
			mapX = TempTroops.Data1(troopNr)
			mapY = TempTroops.Data2(troopNr)
			If mapX > -1 And mapY > -1 Then
				area = AreaMatrixWide(mapX, mapY)
				If area > -1 AndAlso AreaOwner(area) > -1 Then
					If TempTroops.Data3(troopNr) = 1 And AreaOwner(area) > -1 And Not (GetRegime(AreaOwner(area)) = GetGameDataTurn()) Then
						value = TempTroops.Data4(troopNr)
						If value > 0 Then
							If makelog Then
								AddLog(GetAreaName(area, True) & " RECEIVES " & Str(value) & " REINFORCEMENTS (1PROJECTED)")
							End If
							' Weighted average in which the new troops count with entrenchment 1.
							' With AreaEnemy 100, entrenchment 80 and 50 new troops, (8000 + 50) /
							' 150 rounds to 54, and AreaEnemy becomes 150.
							StrAreaEntrench(area) = CInt((AreaEnemy(area) * StrAreaEntrench(area) + value) / (AreaEnemy(area) + value))
							AreaEnemy(area) = AreaEnemy(area) + value
							AreaStartEnemy(area) = AreaStartEnemy(area) + value
						End If
					ElseIf TempTroops.Data3(troopNr) = 2 And AreaOwner(area) > -1 And GetRegime(AreaOwner(area)) = GetGameDataTurn() And game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(mapX, mapY) > 0 Then
						' Finds the minimum adjusted distance from any corps to this area.
						' Distance is 0 if the corps is already there, otherwise AreaSteps. A
						' GroupType above 5 adds 9, and a target with no enemy adds 3. 999 is the
						' starting bound.
						value = 999
						bestGroup = -1
						For groupNr = 0 To GroupCounter
							If CorpsLoc(groupNr) = area Then
								steps = 0
							Else
								steps = AreaSteps(CorpsLoc(groupNr), area)
							End If
							If GroupType(groupNr) > 5 Then
								steps = steps + 9
							End If
							If CorpsTarget(groupNr) > -1 AndAlso AreaEnemy(CorpsTarget(groupNr)) <= 0 Then
								steps = steps + 3
							End If
							If steps < value Then
								value = steps
								bestGroup = groupNr
							End If
						Next
						' Counts the corps tied at that minimum, whether or not they have power
						' left. A tied corps with no CorpsPowerLeft therefore still shrinks the
						' share of the others.
						sameCount = 0
						For groupNr = 0 To GroupCounter
							If CorpsLoc(groupNr) = area Then
								steps = 0
							Else
								steps = AreaSteps(CorpsLoc(groupNr), area)
							End If
							If CorpsTarget(groupNr) > -1 AndAlso AreaEnemy(CorpsTarget(groupNr)) <= 0 Then
								steps = steps + 3
							End If
							If GroupType(groupNr) > 5 Then
								steps = steps + 9
							End If
							If steps = value Then
								sameCount = sameCount + 1
							End If
						Next
						bestSteps = value
						If bestGroup > -1 Then
							' Each tied corps with power left receives value / sameCount. For 90
							' power and 3 tied corps, each gets 30.
							value = TempTroops.Data4(troopNr)
							If value > 0 Then
								For groupNr = 0 To GroupCounter
									If CorpsPowerLeft(groupNr) > 0 Then
										If CorpsLoc(groupNr) = area Then
											steps = 0
										Else
											steps = AreaSteps(CorpsLoc(groupNr), area)
										End If
										If CorpsTarget(groupNr) > -1 AndAlso AreaEnemy(CorpsTarget(groupNr)) <= 0 Then
											steps = steps + 3
										End If
										If GroupType(groupNr) > 5 Then
											steps = steps + 9
										End If
										If steps = bestSteps Then
											bestGroup = groupNr
											If makelog Then
												AddLog(GroupName(bestGroup) & " RECEIVES " & Str(CInt(value / sameCount)) & " REINFORCEMENTS (2PROJECTED)")
											End If
											' Here the new troops count with entrenchment 0. A
											' corps of strength 60 at entrenchment 50 that takes
											' 40 ends up at 3000 / 100 = 30.
											CorpsEntrench(bestGroup) = CInt((CorpsTempStrength(bestGroup) * CorpsEntrench(bestGroup)) / (CorpsTempStrength(bestGroup) + CInt(value / sameCount)))
											CorpsTempStrength(bestGroup) = CorpsTempStrength(bestGroup) + CInt(value / sameCount)
											corpsstartStrength(bestGroup) = corpsstartStrength(bestGroup) + CInt(value / sameCount)
											CorpsPowerLeft(bestGroup) = CorpsPowerLeft(bestGroup) - CInt(value / sameCount)
										End If
									End If
								Next
							End If
						End If
					ElseIf TempTroops.Data3(troopNr) = 3 And AreaOwner(area) > -1 And GetRegime(AreaOwner(area)) = GetGameDataTurn() And game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(mapX, mapY) < 0 Then
						' The area's negative power is overwritten, not added, so the last kind 3
						' entry for an area wins.
						value = TempTroops.Data4(troopNr)
						If makelog Then
							AddLog(GetAreaName(area, True) & " GETS" & Str(Math.Abs(value)) & " NEGATIVE POWER.")
						End If
						StrAreaNegPow(area) = Math.Abs(value)
					End If
				End If
			End If
		Next
	End Sub
	
	''' <summary>
	''' Scans every hex whose area has an owner and reads the AIPower(0) value of that owner's
	''' regime. Positive power on an enemy hex becomes kind 1, positive power on an own hex kind 2,
	''' and negative power on an own hex kind 3, stored as its absolute value. Hexes with zero power
	''' are skipped, and this must run before TroopsPlace.
	''' </summary>
	Public Sub GetStrategyScore_Prepare_TroopsPlace()
		TempTroops = New SimpleList()
		Dim area, mapX, mapY, power As Integer
		Dim troopCount As Integer
		For mapX = 0 To game.Data.MapObj(0).MapWidth
			For mapY = 0 To game.Data.MapObj(0).MapHeight
				area = AreaMatrixWide(mapX, mapY)
				If area > -1 AndAlso AreaOwner(area) > -1 Then
					If AreaOwner(area) > -1 And Not (GetRegime(AreaOwner(area)) = GetGameDataTurn()) Then
						power = game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(mapX, mapY)
						If power > 0 Then
							troopCount = troopCount + 1
							TempTroops.Add(troopCount, 1, mapX, mapY, 1, power, 0, True)
						End If
					ElseIf AreaOwner(area) > -1 And GetRegime(AreaOwner(area)) = GetGameDataTurn() And game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(mapX, mapY) > 0 Then
						power = game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(mapX, mapY)
						If power > 0 Then
							troopCount = troopCount + 1
							TempTroops.Add(troopCount, 1, mapX, mapY, 2, power, 0, True)
						End If
					ElseIf AreaOwner(area) > -1 And GetRegime(AreaOwner(area)) = GetGameDataTurn() And game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(mapX, mapY) < 0 Then
						power = game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(mapX, mapY)
						troopCount = troopCount + 1
						TempTroops.Add(troopCount, 1, mapX, mapY, 3, Math.Abs(power), 0, True)
					End If
				End If
			Next
		Next
	End Sub
	
	''' <summary>
	''' For corps starting in the current area group, the straty entry found by group number lists
	''' successive areas in Data1 to Data5. CorpsMove from 1 to 5 picks the leg: with CorpsMove 3
	''' the target is Data3, reached from Data2, after Data1. Any other CorpsMove leaves the target
	''' at 0.
	''' </summary>
	Public Sub GetStrategyScore_CorpsTarget(ByRef straty As SimpleList, ByVal round As Integer, ByVal makelog As Boolean)
		Dim groupNr, area, nr, target, fromArea, prevArea, hq As Integer
		For groupNr = 0 To GroupCounter
			If CurrentAreaGroup = AreaGroup(CorpsStartLoc(groupNr)) Then
				CorpsTarget(groupNr) = 0
				nr = straty.FindNr(groupNr, -1, -1, -1, -1, -1)
				If nr > -1 Then
					target = 0
					fromArea = 0
					prevArea = 0
					If CorpsMove(groupNr) = 1 Then
						target = straty.Data1(nr)
						fromArea = CorpsStartLoc(groupNr)
						prevArea = -1
					End If
					If CorpsMove(groupNr) = 2 Then
						target = straty.Data2(nr)
						fromArea = straty.Data1(nr)
						prevArea = CorpsStartLoc(groupNr)
					End If
					If CorpsMove(groupNr) = 3 Then
						target = straty.Data3(nr)
						fromArea = straty.Data2(nr)
						prevArea = straty.Data1(nr)
					End If
					If CorpsMove(groupNr) = 4 Then
						target = straty.Data4(nr)
						fromArea = straty.Data3(nr)
						prevArea = straty.Data2(nr)
					End If
					If CorpsMove(groupNr) = 5 Then
						target = straty.Data5(nr)
						fromArea = straty.Data4(nr)
						prevArea = straty.Data3(nr)
					End If
					' A leg that stays in place, or repeats its previous area, yields target -1.
					If fromArea = target Then
						target = -1
					End If
					If prevArea = fromArea Then
						target = -1
					End If
					CorpsTarget(groupNr) = target
					fromArea = 0
					hq = TempGroupHQ(groupNr)
					' On round 1, for a first-leg move whose HQ has an attack or defend order
					' within the area range, the chosen target is compared with those orders. It
					' counts as the same when it matches AIAttack or AIFollowup, when there is no
					' attack order, or when the attack area is already owned by the current
					' regime.
					If (hq > -1 And round = 1) AndAlso (game.Data.UnitObj(hq).AIAttack > -1 Or game.Data.UnitObj(hq).AIDefend > -1) AndAlso (CorpsMove(groupNr) = 1 And game.Data.UnitObj(hq).AIAttack <= AreaCount And game.Data.UnitObj(hq).AIDefend <= AreaCount) Then
						nr = 0
						If game.Data.UnitObj(hq).AIAttack = CorpsTarget(groupNr) Then
							nr = 1
						ElseIf game.Data.UnitObj(hq).AIAttack = -1 Then
							nr = 1
						ElseIf game.Data.UnitObj(hq).AIFollowup = CorpsTarget(groupNr) Then
							nr = 1
						End If
						If game.Data.UnitObj(hq).AIAttack > -1 AndAlso GetRegime(AreaOwner(game.Data.UnitObj(hq).AIAttack)) = GetGameDataTurn() Then
							nr = 1
						End If
						If nr = 1 Then
							If makelog Then
								AddLog(GroupName(groupNr) & " IS SAME")
							End If
							StrConsistSame = StrConsistSame + 1
						End If
						If nr = 0 Then
							If makelog Then
								AddLog(GroupName(groupNr) & " IS DIFFERENT")
							End If
							StrConsistDifferent = StrConsistDifferent + 1
						End If
					End If
					' A defending corps without a positive target digs in by 15 per call, capped
					' at 100.
					If CorpsTarget(groupNr) <= 0 And Not Attacker Then
						CorpsEntrench(groupNr) = CorpsEntrench(groupNr) + 15
						If CorpsEntrench(groupNr) > 100 Then
							CorpsEntrench(groupNr) = 100
						End If
					End If
					' Progress toward an own-held target is max(5, speed). Another max(6, speed)
					' is added when no own area bordering the target touches an enemy, and
					' RuleVar(811) times max(5, speed) is added when that rule is set. With speed
					' 3 and no enemy near, this gives 5 + 6 = 11.
					If CorpsMove(groupNr) > 0 And CorpsTarget(groupNr) > 0 Then
						If GetRegime(AreaOwner(CorpsTarget(groupNr))) = GetGameDataTurn() Then
							CorpsMoveProgress(groupNr) = CorpsMoveProgress(groupNr) + Math.Max(5, GetAverageHexSpeedofCorpsUnit(groupNr, True))
							nr = 0
							For area = 1 To AreaCount
								If AreaBorder(area, CorpsTarget(groupNr)) > 0 AndAlso GetRegime(AreaOwner(area)) = GetGameDataTurn() AndAlso GetAreaEnemyNeighbourCount(area) > 0 Then
									nr = nr + 1
								End If
							Next
							If nr = 0 Then
								CorpsMoveProgress(groupNr) = CorpsMoveProgress(groupNr) + Math.Max(6, GetAverageHexSpeedofCorpsUnit(groupNr, True))
							End If
							If game.Data.RuleVar(811) > 0 Then
								CorpsMoveProgress(groupNr) = CorpsMoveProgress(groupNr) + CInt(game.Data.RuleVar(811) * Math.Max(5, GetAverageHexSpeedofCorpsUnit(groupNr, True)))
							End If
							CorpsEntrench(groupNr) = 0
						Else
							' An unowned target gives 1.5 times the base: with speed 3 that is 5 +
							' CInt(2.5) = 5 + 2 = 7. An enemy target uses the hostile-ground speed
							' with a floor of 4. Any move toward a positive target resets
							' entrenchment to 0.
							If GetRegime(AreaOwner(CorpsTarget(groupNr))) = -1 Then
								CorpsMoveProgress(groupNr) = CorpsMoveProgress(groupNr) + Math.Max(5, GetAverageHexSpeedofCorpsUnit(groupNr, True))
								CorpsMoveProgress(groupNr) = CorpsMoveProgress(groupNr) + CInt(Math.Max(5, GetAverageHexSpeedofCorpsUnit(groupNr, True)) / 2)
							Else
								CorpsMoveProgress(groupNr) = CorpsMoveProgress(groupNr) + Math.Max(4, GetAverageHexSpeedofCorpsUnit(groupNr, False))
							End If
							CorpsEntrench(groupNr) = 0
						End If
					End If
					If makelog Then
						AddLog(GroupName(groupNr) & " ENTRENCH = " & Str(CorpsEntrench(groupNr)))
					End If
				End If
			End If
		Next
	End Sub
	
End Class
