Option Strict Off
Option Explicit On
Partial Public Class NewAIClass
	
	''' <summary>
	''' Scores one strategy by resetting all simulation arrays, reading per-corps stance and
	''' air-support choices from Straty, then running maxturn rounds. Each round runs targeting,
	''' supply, enemy moves and attacks, then scores the round. Round scores are summed, adjusted
	''' for consistency, closeness to the front, encirclement escapes and total surviving strength.
	''' Returns -99999 when Straty is Nothing.
	''' </summary>
	Public Function GetStrategyScore(ByRef Straty As SimpleList, ByVal makelog As Boolean, ByVal Progress As Single) As Integer
		Dim maxturn, counter, j, p3, p4, endscore As Integer
		Dim endround As Integer
		
		Dim s1, VPcounter, enemyitem, p2 As Integer
		
		' Rebuilt on every call and refilled from StartEnemySupplyGone, so repeated scorings of
		' different strategies all begin from the same supply state.
		ReDim EnemySupplyGone(AreaCount)
		
		For counter = 0 To AreaCount
			EnemySupplyGone(counter) = StartEnemySupplyGone(counter)
		Next 
		
		' Area arrays are only ever grown, never shrunk; when they are already large enough they
		' are zeroed in place so no state leaks from the previous strategy.
		If StrCurSides.GetUpperBound(0) < AreaCount Then
			ReDim StrCurSides(AreaCount)
			ReDim StrCounterAttack(AreaCount, AreaCount)
			ReDim StrLandEnemySupply(AreaCount)
			ReDim StrOrigAreaOwner(AreaCount)
			ReDim StrAreaEntrench(AreaCount)
			ReDim StrAreaNegPow(AreaCount)
			
		Else
			For counter = 0 To AreaCount
				StrCurSides(counter) = 0
				For j = 0 To AreaCount
					StrCounterAttack(counter, j) = 0
				Next 
				StrLandEnemySupply(counter) = 0
				StrOrigAreaOwner(counter) = 0
				StrAreaEntrench(counter) = 0
				StrAreaNegPow(counter) = 0
			Next 
		End If
		StrTempCorpsCounter = 0
		
		
		' The reset branch leaves AreaOwner, FriendlySupply and EnemySupply uncleared; AreaOwner
		' is reloaded from the map below for indices 1 to AreaCount.
		If FriendlySupply.GetUpperBound(0) < AreaCount Or AreaCounterPower.GetUpperBound(0) < AreaCount Then
			ReDim AreaOwner(AreaCount)
			ReDim AreaCounterPower(AreaCount)
			ReDim AreaCounterDirections(AreaCount, 9)
			ReDim AreaCounterRegime(AreaCount, 9)
			ReDim AreaCounterStep(AreaCount)
			ReDim AreaEnemy(AreaCount)
			ReDim FriendlySupply(AreaCount)
			ReDim EnemySupply(AreaCount)
			ReDim AreaStartEnemy(AreaCount)
			
		Else
			For counter = 0 To AreaCount
				AreaCounterPower(counter) = 0
				For j = 0 To 9
					AreaCounterDirections(counter, j) = 0
					AreaCounterRegime(counter, j) = 0
				Next 
				AreaCounterStep(counter) = 0
				AreaEnemy(counter) = 0
				AreaStartEnemy(counter) = 0
			Next 
		End If
		
		' Corps arrays are grown when any tested one is too small, otherwise zeroed. CorpsLoc,
		' CorpsMove, CorpsEntrench and the strength copies are set again in the loop below either
		' way.
		If CorpsTempAirStrength.GetUpperBound(0) < GroupCounter Or CorpsTopRatio.GetUpperBound(0) < GroupCounter Or CorpsLoc.GetUpperBound(0) < GroupCounter Or CorpsTarget.GetUpperBound(0) < GroupCounter Or CorpsAirEffect.GetUpperBound(0) < GroupCounter Then
			ReDim CorpsAirEffect(GroupCounter)
			ReDim CorpsEntrench(GroupCounter)
			
			ReDim CorpsLoc(GroupCounter)
			ReDim CorpsTarget(GroupCounter)
			ReDim CorpsMove(GroupCounter)
			ReDim CorpsMoveProgress(GroupCounter)
			ReDim CorpsStance(GroupCounter)
			ReDim CorpsTempStrength(GroupCounter)
			ReDim corpsstartStrength(GroupCounter)
			ReDim CorpsTempAirStrength(GroupCounter)
			ReDim CorpsFirstAreaBattle(GroupCounter)
			
			ReDim CorpsTopRatio(GroupCounter)
		Else
			For counter = 0 To GroupCounter
				CorpsAirEffect(counter) = 0
				CorpsTarget(counter) = 0
				CorpsMoveProgress(counter) = 0
				CorpsTempAirStrength(counter) = 0
				CorpsFirstAreaBattle(counter) = 0
				
				CorpsTopRatio(counter) = 0
			Next 
		End If
		
		If CorpsStance.GetUpperBound(0) < GroupCounter Then
			ReDim CorpsStance(GroupCounter)
		End If
		
		If CorpsAirStrength.GetUpperBound(0) < GroupCounter Then
			' Preserve keeps existing air strengths, because they are inputs to the air-support
			' step rather than simulation state.
			ReDim Preserve CorpsAirStrength(GroupCounter)
		End If
		
		If IsNothing(Straty) Then
			Return -99999
		End If
		
		
		' First round of area groups with several groups gets 4 rounds, a single group (or none)
		' gets 10, and any other case gets 7.
		If AreaGroupRound = 1 And AreaGroupCount > 1 Then
			maxturn = 4
		ElseIf AreaGroupCount <= 1 Then
			maxturn = 10
		ElseIf AreaGroupCount <= 3 Then
			maxturn = 7
		Else
			maxturn = 7
		End If
		
		
		' Progress is forced to 1 when ProdBonus is at least 250, or at least 100 with Progress
		' above 0.4.
		If game.Data.RegimeObj(GetGameDataTurn()).ProdBonus >= 100 And Progress > 0.4 Then
			Progress = 1
		End If
		If game.Data.RegimeObj(GetGameDataTurn()).ProdBonus >= 250 Then
			Progress = 1
		End If
		
		
		' Area 0 is skipped. Owner comes from the hex at the area centre, and StrAreaEntrench
		' holds the average entrenchment of units not belonging to the turn's regime in that area.
		For counter = 1 To AreaCount
			AreaOwner(counter) = game.Data.MapObj(0).HexObj(AreaCenter(counter).x, AreaCenter(counter).y).Regime
			StrOrigAreaOwner(counter) = AreaOwner(counter)
			AreaEnemy(counter) = AreaStrength(counter)
			AreaStartEnemy(counter) = AreaStrength(counter)
			StrAreaEntrench(counter) = GetAverageAreaEntrench(counter)
		Next 
		
		
		
		' Every corps restarts at its start area with full strength. Its stance comes from the
		' Straty entry keyed j+99000, defaulting to 2, and its entrenchment is averaged over
		' category 1 units only.
		For j = 0 To GroupCounter
			CorpsLoc(j) = CorpsStartLoc(j)
			CorpsMove(j) = 1
			CorpsMoveProgress(j) = 0
			CorpsAirEffect(j) = 100
			CorpsEntrench(j) = GetAverageCorpsEntrench(j, 1)
			enemyitem = Straty.FindNr(j + 99000, -1, -1, -1, -1, -1)
			If enemyitem > -1 Then
				CorpsStance(j) = Straty.Data1(enemyitem)
			Else
				CorpsStance(j) = 2
			End If
			
			CorpsTempStrength(j) = CorpsStrength(j)
			corpsstartStrength(j) = CorpsStrength(j)
		Next 
		
		' Air support: the Straty entry keyed j+199000 names a target group in Data1.
		' Effectiveness is 100 minus 5 per distance unit between start areas, floored at 0, and is
		' blended into the target's CorpsAirEffect as a strength-weighted average. Example: target
		' effect 100 with 0 air, supporter air 10 at distance 4 gives 80; a second supporter with
		' air 10 at distance 10 gives (80*10+50*10)/20=65.
		For j = 0 To GroupCounter
			enemyitem = Straty.FindNr(j + 199000, -1, -1, -1, -1, -1)
			If enemyitem > -1 Then
				If Straty.Data1(enemyitem) > -1 Then
					s1 = game.HandyFunctionsObj.Distance(AreaCenter(CorpsLoc(j)).x, AreaCenter(CorpsLoc(j)).y, 0, AreaCenter(CorpsLoc(Straty.Data1(enemyitem))).x, AreaCenter(CorpsLoc(Straty.Data1(enemyitem))).y, 0, 9999)
					s1 = 100 - s1 * 5
					If 0 > s1 Then
						s1 = 0
					End If
					If CorpsAirStrength(j) > 0 Then
						CorpsAirEffect(Straty.Data1(enemyitem)) = (CorpsAirEffect(Straty.Data1(enemyitem)) * CorpsTempAirStrength(Straty.Data1(enemyitem)) + s1 * CorpsAirStrength(j)) / (CorpsTempAirStrength(Straty.Data1(enemyitem)) + CorpsAirStrength(j))
						CorpsTempAirStrength(Straty.Data1(enemyitem)) = CorpsTempAirStrength(Straty.Data1(enemyitem)) + CorpsAirStrength(j)
					End If
					
				End If
			End If
		Next 
		
		
		endscore = 0
		
		If makelog Then
			AddLog("STRATEGY SCORE")
		End If
		If makelog Then
			AddLog("Is attacker = " & Str(Attacker))
		End If
		
		StrConsistSame = 0
		StrConsistDifferent = 0
		
		' Logs the starting area state; endround is still 0 at this point.
		If makelog Then
			If makelog Then
				AddLog("INITIAL SETUP****" & Str(endround) & "****")
			End If
			VPcounter = 0
			For counter = 1 To AreaCount
				If makelog And AreaEnemy(counter) > 0 Then
					AddLog(GetAreaName((counter), True) & ", Owner = " & Str(AreaOwner(counter)) & ", AreaEnemy = " & Str(AreaEnemy(counter)) & ", AreaSupply = " & Str(EnemySupply(counter)))
					VPcounter = VPcounter + AreaEnemy(counter)
				End If
			Next 
			If makelog Then
				AddLog("TOTAL AreaEnemy = " & Str(VPcounter))
			End If
			If makelog Then
				AddLog("***")
			End If
		End If
		
		
		' The order inside a round matters: corps targets are chosen first, then friendly supply,
		' then enemy supply, placement and enemy movement, and finally attacks, whose results the
		' round score reads.
		While endround < maxturn
			endround = endround + 1
			If makelog Then
				AddLog("ROUND " & Str(endround))
			End If
			GetStrategyScore_CorpsTarget(Straty, endround, makelog)
			GetStrategyScore_FriendlySupply(endround)
			
			' With ProdBonus under 100, enemy supply is recomputed only in round 1, every third
			' round, or when defending. Enemy movement runs in rounds 1-2, every third round, in a
			' meeting engagement, or when defending. Otherwise both run every round.
			If game.Data.RegimeObj(GetGameDataTurn()).ProdBonus < 100 Then
				If endround = 1 Or endround Mod 3 = 0 Or Not Attacker Then
					GetStrategyScore_EnemySupply()
				End If
				GetStrategyScore_TroopsPlace(endround, makelog)
				If endround <= 2 Or endround Mod 3 = 0 Or Meeting Or Not Attacker Then
					GetStrategyScore_MoveEnemy(endround, makelog)
				End If
			Else
				GetStrategyScore_EnemySupply()
				
				GetStrategyScore_TroopsPlace(endround, makelog)
				GetStrategyScore_MoveEnemy(endround, makelog)
			End If
			If makelog Then
				If makelog Then
					AddLog("****" & Str(endround) & "****")
				End If
				VPcounter = 0
				For counter = 1 To AreaCount
					If makelog And AreaEnemy(counter) > 0 Then
						AddLog(GetAreaName((counter), True) & ", Owner = " & Str(AreaOwner(counter)) & ", AreaEnemy = " & Str(AreaEnemy(counter)) & ", AreaSupply = " & Str(EnemySupply(counter)))
						VPcounter = VPcounter + AreaEnemy(counter)
					End If
				Next 
				If makelog Then
					AddLog("TOTAL AreaEnemy = " & Str(VPcounter))
				End If
				If makelog Then
					AddLog("***")
				End If
				
				VPcounter = 0
				For counter = 0 To GroupCounter
					If makelog And CorpsTempStrength(counter) > 0 Then
						AddLog(GroupName(counter) & ", TempStr = " & Str(CorpsTempStrength(counter)) & ", Str = " & Str(CorpsStrength(counter)) & ", Area = " & GetAreaName(CorpsLoc(counter), True) & ", Supply=" & Str(FriendlySupply(CorpsLoc(counter))))
					End If
					VPcounter = VPcounter + CorpsTempStrength(counter)
				Next 
				If makelog Then
					AddLog("TOTAL TempStr = " & Str(VPcounter))
				End If
			End If
			
			
			GetStrategyScore_Attacks(Straty, endround, makelog)
			VPcounter = GetStrategyScoreForVP(makelog, endround)
			If makelog Then
				AddLog(Str(endround) & ") SCORE FOR VP= " & Str(VPcounter))
			End If
			' An attacker's early rounds weigh more: x5 in round 1, x3 in round 2, x2 in round 3;
			' later rounds are unchanged.
			If Attacker Then
				If endround = 1 Then
					VPcounter = VPcounter * 5
				End If
				If endround = 2 Then
					VPcounter = VPcounter * 3
				End If
				If endround = 3 Then
					VPcounter = VPcounter * 2
				End If
				If endround = 4 Then
					VPcounter = VPcounter * 1
				End If
				If endround = 5 Then
					VPcounter = VPcounter * 1
				End If
				If endround = 6 Then
					VPcounter = VPcounter * 1
				End If
			End If
			If makelog Then
				AddLog(Str(endround) & ") SCORE AFTER ADJUSTMENT ROUND NR = " & Str(VPcounter))
			End If
			
			' Half of an attacker's round score is scaled by the GetStrategyScoreForEnemyLeft
			' factor. Example: 100 with factor 0.4 gives 50+20=70; the result is rounded back to
			' Integer.
			If Attacker Then
				VPcounter = VPcounter * 0.5 + VPcounter * 0.5 * GetStrategyScoreForEnemyLeft()
			End If
			If makelog And Attacker Then
				AddLog(Str(endround) & ") SCORE AFTER ADJUSTMENT ENEMY RATIO (" & Str(GetStrategyScoreForEnemyLeft) & ") = " & Str(VPcounter))
			End If
			
			
			
			' Ten percent of a positive score is scaled by the kill ratio. Scores between -1000
			' and 0 use the reciprocal instead, so a higher ratio shrinks the penalty; scores at
			' or below -1000 are left unchanged. Example: -100 with ratio 2 gives -90 + -10*0.5 =
			' -95.
			If VPcounter > 0 Then
				VPcounter = VPcounter * 0.9 + VPcounter * 0.1 * GetStrategyScoreForKillRatio()
			Else
				If VPcounter > -1000 Then
					VPcounter = VPcounter * 0.9 + VPcounter * 0.1 * (1 / GetStrategyScoreForKillRatio())
				End If
			End If
			If makelog Then
				AddLog(Str(endround) & ") SCORE AFTER ADJUSTMENT 0.1 (" & Str(GetStrategyScoreForKillRatio) & ") KILL RATIO = " & Str(VPcounter))
			End If
			
			
			
			' The round score is added once here; for an attacker a copy re-weighted by the
			' unused-corps factor is added again below, so attacker rounds count twice. A zero
			' score takes the reciprocal branch and stays 0.
			endscore = endscore + VPcounter
			If Attacker Then
				If VPcounter > 0 Then
					VPcounter = VPcounter * 0.2 + VPcounter * 0.8 * GetStrategyScoreForUnusedCorps(makelog)
				Else
					VPcounter = VPcounter * 0.2 + VPcounter * 0.8 * (1 / GetStrategyScoreForUnusedCorps(makelog))
				End If
				If makelog Then
					AddLog(Str(endround) & ") SCORE AFTER ADJUSTMENT (" & Str(GetStrategyScoreForUnusedCorps(False)) & ") UNUSED RATIO = " & Str(VPcounter))
				End If
				
				endscore = endscore + VPcounter
			End If
			
			
			' Bonus for simulated strength in an area above its threshold, divided by 1 plus the
			' rounds still to play, so late rounds count more. Example: maxturn 7, round 5, 30
			' strength against threshold 20 with Data2 3 gives 10*3/3=10; in round 7 it gives 30.
			For counter = 0 To TempPowerAbove.Counter
				p2 = 0
				For p3 = 0 To GroupCounter
					If CorpsLoc(p3) = TempPowerAbove.Id(counter) Then
						p2 = p2 + CorpsTempStrength(p3)
					End If
				Next 
				If p2 > TempPowerAbove.Data1(counter) Then
					p2 = p2 - TempPowerAbove.Data1(counter)
					p2 = p2 * TempPowerAbove.Data2(counter)
					p2 = p2 / (1 + (maxturn - endround))
					endscore = endscore + p2
					If makelog Then
						AddLog(Str(p2) & " points for PowerAbove Points in area " & GetAreaName(TempPowerAbove.Id(counter), True))
					End If
				End If
			Next
			
			
			If makelog Then
				AddLog("***=> END OF ROUND SCORE = " & Str(endscore))
			End If
		End While
		
		
		Dim myconsistency As Single
		
		' Consistency only applies after the first game round and when any counts were recorded.
		' For negative scores the reciprocal amplifies the penalty: -200 with ratio 0.5 gives -100
		' + -100*2 = -300. A ratio of 0 just halves the score.
		If (StrConsistSame + StrConsistDifferent) > 0 And game.Data.Round > 1 Then
			myconsistency = StrConsistSame / (StrConsistSame + StrConsistDifferent)
			If makelog Then
				AddLog("CONSISTENCY MODIFIER (FOR 1/2 OF SCORE) = " & Str(myconsistency))
			End If
			If endscore > 0 Then
				endscore = endscore * 0.5 + endscore * 0.5 * myconsistency
			Else
				If myconsistency = 0 Then
					endscore = endscore * 0.5
				Else
					endscore = endscore * 0.5 + endscore * 0.5 * (1 / myconsistency)
				End If
			End If
		End If
		
		' Both closeness penalties are subtracted. The first measures against the simulated
		' AreaOwner, the second against the owner currently on the map.
		endscore = endscore - ClosenessToFrontScore(makelog)
		If makelog Then
			AddLog("***=> SCORE AFTER ADDING CLOSENESS TO PROGNOSED ENEMY POSITION = " & Str(endscore))
		End If
		
		
		endscore = endscore - ClosenessToCurrentFrontScore(makelog)
		If makelog Then
			AddLog("***=> SCORE AFTER ADDING CLOSENESS TO CURRENT ENEMY POSITION= " & Str(endscore))
		End If
		
		
		' Adds a corps' simulated strength when its start area lacked supply at the start and its
		' final area has supply 1.
		For counter = 0 To GroupCounter
			
			If StartFriendlySupply(CorpsStartLoc(counter)) = 0 AndAlso FriendlySupply(CorpsLoc(counter)) = 1 Then
				p4 = CorpsTempStrength(counter)
				endscore = endscore + p4
				If makelog Then
					AddLog(Str(p4) & " points for surving power points from encirclement ")
				End If
			End If
		Next
		
		If makelog Then
			AddLog("***=> FINAL SCORE AFTER ALL ROUNDS = " & Str(endscore))
		End If
		' Adds the rounded square root of total surviving simulated strength, so survival helps
		' with diminishing returns (400 gives 20).
		p2 = 0
		
		For p3 = 0 To GroupCounter
			p2 = p2 + CorpsTempStrength(p3)
		Next
		endscore = endscore + CInt(System.Math.Sqrt(p2))
		If makelog Then
			AddLog("***=> FINAL SCORE AFTER SQRT(TOTALTROOPS) added = " & Str(endscore))
		End If
		
		Return (endscore)
		
	End Function
	
	''' <summary>
	''' Penalty for land corps (GroupType up to 5) that are placed, lie in the current area group
	''' and ended with at least their start strength. It finds the nearest area hostile under
	''' simulated AreaOwner that carries AI or map VP. The step band gives 0 at one step, rising by
	''' 2 per step to 14 at eight or more, multiplied by the fourth root of start strength.
	''' </summary>
	Public Function ClosenessToFrontScore(ByVal makelog As Boolean) As Integer
		Dim s As Integer
		For i As Integer = 0 To GroupCounter
			s = 999999
			Dim n As Integer = 0
			Dim j As Integer = 0
			Dim Points As Integer = 0
			If GroupType(i) <= 5 And CorpsLoc(i) > 0 Then
				If AreaGroup(CorpsLoc(i)) = CurrentAreaGroup Then
					If CorpsStrength(i) <= CorpsTempStrength(i) Then
						For k As Integer = 1 To AreaCount
							If (game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, AreaOwner(k))) AndAlso (game.Data.RegimeObj(game.Data.Turn).AIVP(0).Value(AreaCenter(k).x, AreaCenter(k).y) > 0 Or game.Data.MapObj(0).HexObj(AreaCenter(k).x, AreaCenter(k).y).VP > 0) Then
								j = AreaSteps(k, CorpsLoc(i))
								If (AreaSteps(k, CorpsLoc(i)) <= 1) Then
									n = 0
								ElseIf (AreaSteps(k, CorpsLoc(i)) <= 2) Then
									n = 2
								ElseIf (AreaSteps(k, CorpsLoc(i)) <= 3) Then
									n = 4
								ElseIf (AreaSteps(k, CorpsLoc(i)) <= 4) Then
									n = 6
								ElseIf (AreaSteps(k, CorpsLoc(i)) <= 5) Then
									n = 8
								ElseIf (AreaSteps(k, CorpsLoc(i)) <= 6) Then
									n = 10
								ElseIf (AreaSteps(k, CorpsLoc(i)) <= 7) Then
									n = 12
								Else
									n = 14
								End If
								' Only a strictly closer nonzero distance replaces the current
								' choice, so on ties the lowest area index wins.
								If j > 0 AndAlso j < s Then
									s = j
									Points = n
								End If
							End If
						Next
					End If
					' s stays 999999 when no qualifying area was found or the corps lost strength,
					' so such corps add no penalty.
					If s <= 99999 Then
						If makelog Then
							AddLog(Str(Points) & " point multiplier for " & GroupName(i) & ". Closest enemy dist =" & Str(s))
						End If
						' Example: nearest target 3 steps away gives 4, and start strength 81
						' gives a fourth root of 3, so 12 points are removed.
						Points = CInt(System.Math.Sqrt(System.Math.Sqrt(corpsstartStrength(i)))) * Points
						ClosenessToFrontScore = ClosenessToFrontScore + Points
						If makelog Then
							AddLog("Removes -" & Str(Points))
						End If
					End If
				End If
			End If
		Next
		
	End Function
	
	''' <summary>
	''' Same penalty as ClosenessToFrontScore, but hostility is taken from the regime currently on
	''' the map hex rather than the simulated owner, and the result is halved.
	''' </summary>
	Public Function ClosenessToCurrentFrontScore(ByVal makelog As Boolean) As Integer
		Dim s As Integer
		For i As Integer = 0 To GroupCounter
			s = 999999
			Dim n As Integer = 0
			Dim j As Integer = 0
			Dim Points As Integer = 0
			If GroupType(i) <= 5 And CorpsLoc(i) > 0 Then
				If AreaGroup(CorpsLoc(i)) = CurrentAreaGroup Then
					If CorpsStrength(i) <= CorpsTempStrength(i) Then
						For k As Integer = 1 To AreaCount
							If (game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(AreaCenter(k).x, AreaCenter(k).y).Regime)) AndAlso (game.Data.RegimeObj(game.Data.Turn).AIVP(0).Value(AreaCenter(k).x, AreaCenter(k).y) > 0 Or game.Data.MapObj(0).HexObj(AreaCenter(k).x, AreaCenter(k).y).VP > 0) Then
								j = AreaSteps(k, CorpsLoc(i))
								If (AreaSteps(k, CorpsLoc(i)) <= 1) Then
									n = 0
								ElseIf (AreaSteps(k, CorpsLoc(i)) <= 2) Then
									n = 2
								ElseIf (AreaSteps(k, CorpsLoc(i)) <= 3) Then
									n = 4
								ElseIf (AreaSteps(k, CorpsLoc(i)) <= 4) Then
									n = 6
								ElseIf (AreaSteps(k, CorpsLoc(i)) <= 5) Then
									n = 8
								ElseIf (AreaSteps(k, CorpsLoc(i)) <= 6) Then
									n = 10
								ElseIf (AreaSteps(k, CorpsLoc(i)) <= 7) Then
									n = 12
								Else
									n = 14
								End If
								If j > 0 AndAlso j < s Then
									s = j
									Points = n
								End If
							End If
						Next
					End If
					If s <= 99999 Then
						If makelog Then
							AddLog(Str(Points) & " point multiplier for " & GroupName(i) & ". Closest CURRENT FRONT enemy dist =" & Str(s))
						End If
						Points = CInt(System.Math.Sqrt(System.Math.Sqrt(corpsstartStrength(i)))) * Points
						' CInt rounds halves to even: 3/2 becomes 2 but 5/2 becomes 2.
						Points = CInt(Points / 2)
						ClosenessToCurrentFrontScore = ClosenessToCurrentFrontScore + Points
						If makelog Then
							AddLog("Removes -" & Str(Points))
						End If
					End If
				End If
			End If
		Next
		
	End Function
	
	''' <summary>
	''' Breadth-first search over wide borders. stemp holds each reached area's level, with the
	''' start at 1 and neighbours of level s3 getting s3+1. It returns s3 when too is reached, so a
	''' direct neighbour returns 1. It returns 9999 when maxstep is exceeded or nothing new is
	''' reached; from equal to too is never reported as found.
	''' </summary>
	Public Function GetAreaBorderSteps(ByVal from As Integer, ByVal too As Integer, ByVal maxstep As Integer) As Integer
		Dim counter, counter2, s2, s3 As Integer
		Dim stemp(AreaCount) As Integer
		
		stemp(from) = 1
		s2 = 1
		s3 = 0
		
		Do While s2 = 1
			s2 = 0
			s3 = s3 + 1
			
			' Checked before each expansion, so maxstep 1 lets only direct neighbours be found.
			' Example: chain A-B-C from A to C needs maxstep of at least 2 and returns 2.
			If s3 > maxstep Then
				Return (9999)
			End If
			
			For counter = 1 To AreaCount
				If stemp(counter) = s3 Then
					For counter2 = 1 To AreaCount
						If AreaWideBorder(counter, counter2) > 0 And AreaWideBorder(counter, counter2) < 99 And counter <> counter2 Then
							If stemp(counter2) = 0 Then
								stemp(counter2) = s3 + 1
								If too = counter2 Then
									Return (s3)
								End If
								s2 = 1
							End If
						End If
					Next 
				End If
			Next 
		Loop 
		
		Return (9999)
		
	End Function
	
	''' <summary>
	''' Same search over narrow borders, using the shared stemp field, which is cleared first.
	''' </summary>
	Public Function GetAreaNarrowBorderSteps(ByVal from As Integer, ByVal too As Integer, ByVal maxstep As Integer) As Integer
		Dim counter, counter2, s2, s3 As Integer
		
		For counter = 0 To AreaCount
			stemp(counter) = 0
		Next 
		stemp(from) = 1
		s2 = 1
		s3 = 0
		
		Do While s2 = 1
			s2 = 0
			s3 = s3 + 1
			
			If s3 > maxstep Then
				Return (9999)
			End If
			
			For counter = 1 To AreaCount
				If stemp(counter) = s3 Then
					For counter2 = 1 To AreaCount
						If AreaNarrowBorder(counter, counter2) > 0 And AreaNarrowBorder(counter, counter2) < 99 And counter <> counter2 Then
							If stemp(counter2) = 0 Then
								stemp(counter2) = s3 + 1
								If too = counter2 Then
									Return (s3)
								End If
								s2 = 1
							End If
						End If
					Next 
				End If
			Next 
		Loop 
		
		Return (9999)
		
	End Function
	
	''' <summary>
	''' Power-weighted average of CurrentEntrench over all subformations of placed, non-predefined
	''' units in group grp; CatOnly -1 accepts any category. Example: 10 power at 50 and 30 power at
	''' 10 give 800/40=20. Returns 0 when no power is found.
	''' </summary>
	Public Function GetAverageCorpsEntrench(ByVal grp As Integer, Optional ByVal CatOnly As Integer = -1) As Integer
		Dim CountEnt As Integer
		Dim TotalEnt As Integer
		Dim counter, j, sf, x As Integer
		
		For counter = 0 To game.Data.UnitCounter
			
			If game.Data.UnitObj(counter).PreDef = -1 Then
				If game.Data.UnitObj(counter).AIGroup = grp And game.Data.UnitObj(counter).X > -1 Then
					If (game.Data.UnitObj(counter).TempCategory = CatOnly) Or (CatOnly = -1) Then
						For j = 0 To game.Data.UnitObj(counter).SFCount
							sf = game.Data.UnitObj(counter).SFList(j)
							x = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).PowerPts * game.Data.SFObj(sf).Qty
							CountEnt = CountEnt + x * game.Data.SFObj(sf).CurrentEntrench
							TotalEnt = TotalEnt + x
						Next
					End If
				End If
			End If
		Next 
		If TotalEnt = 0 Then
			Return (0)
		Else
			' The division is done in floating point and rounded on return to Integer, halves to
			' even (2.5 becomes 2).
			Return (CountEnt / TotalEnt)
		End If
		
	End Function
	
	''' <summary>
	''' Same weighted average, taken over placed, non-predefined units of any regime other than the
	''' one playing whose hex maps to Area in AreaMatrixNarrow.
	''' </summary>
	Public Function GetAverageAreaEntrench(ByVal Area As Integer, Optional ByVal CatOnly As Integer = -1) As Integer
		Dim CountEnt As Integer
		Dim TotalEnt As Integer
		Dim counter, j, sf, x As Integer
		
		For counter = 0 To game.Data.UnitCounter
			
			If game.Data.UnitObj(counter).PreDef = -1 Then
				If Not (GetRegime(game.Data.UnitObj(counter).Regime) = GetGameDataTurn()) And game.Data.UnitObj(counter).X > -1 Then
					If AreaMatrixNarrow(game.Data.UnitObj(counter).X, game.Data.UnitObj(counter).Y) = Area Then
						If (game.Data.UnitObj(counter).TempCategory = CatOnly) Or (CatOnly = -1) Then
							For j = 0 To game.Data.UnitObj(counter).SFCount
								sf = game.Data.UnitObj(counter).SFList(j)
								x = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).PowerPts * game.Data.SFObj(sf).Qty
								CountEnt = CountEnt + x * game.Data.SFObj(sf).CurrentEntrench
								TotalEnt = TotalEnt + x
							Next
						End If
					End If
				End If
			End If
		Next 
		If TotalEnt = 0 Then
			Return (0)
		Else
			Return (CountEnt / TotalEnt)
		End If
		
	End Function
	
End Class
