Option Strict Off
Option Explicit On

Partial Public Class NewAIClass
	
	''' <summary>
	''' Runs two phases and leaves the plan in BestStrategy and the strategic flags in
	''' CorpsStrategic. The first phase searches each area group in rounds, merging groups between
	''' rounds. The second phase varies one path step of one group at a time and keeps any change
	''' that scores higher. When OnlyOneRound is True, the first phase runs a single round, with no
	''' merges before fine-tuning starts.
	''' </summary>
	Public Sub FindBestStrategy(ByVal OnlyOneRound As Boolean)
		Dim StrategyCounter2 As Integer
		Dim OkScore As Integer
		Dim EndMove As Integer
		Dim BestScore As Integer
		Dim OkCurrentGroupTarget As Integer
		Dim OkSecondTarget As Integer
		Dim OkThirdTarget As Integer
		Dim k As Integer
		Dim TempR As Integer
		Dim AreaTarget1 As Integer
		Dim UseAreaAsTarget2 As Integer
		Dim UseAreaAsTarget3 As Integer
		Dim tempSimpleList(99) As SimpleList
		Dim TempCorpsStrategicBest() As Boolean
		Dim i As Integer
		Dim k2 As Integer
		Dim tempNr As Integer
		Dim TempSimpleList2 As SimpleList
		Dim Score As Integer
		Dim TempK As Integer
		Dim r As Integer
		Dim ok As Integer
		Dim FindBestStrategy_MaxRegimes As Integer
		Dim MaxSearch As Integer
		Dim TempStrategyCounter As Integer
		Dim LastEventCounter As Integer
		Dim HistoryVPNr As Integer
		Dim TempVPGroup As Integer
		Dim MaxStrategicCost As Integer
		Dim HisArea As Integer
		Dim UseRandomEventHistory As Integer
		
		' The array grows to AreaCount while keeping its existing entries, so flags set before
		' this call survive.
		ReDim Preserve AreaIsHistoricalArea(AreaCount)
		' Seeding from turn, round and map width makes every Rnd() call below repeat the same
		' sequence for the same game state.
		Randomize(game.Data.Turn + game.Data.Round + game.Data.MapObj(0).MapWidth)
		
		Dim AILog As Boolean
		AILog = False
		Dim SearchDepth As Integer
		SearchDepth = 1
		' Round 0 makes the outer loop condition true on entry, so at least one round runs even
		' when there is only one area group.
		AreaGroupRound = 0
		
		SetFindBestStrategyStuff()
		SetInitialAreaGroups()
		
		If AILog Then
			AddLog("FIND STRATEGY")
		End If
		
		' Declared here with one slot per area.
		Dim tempAreaOwner(AreaCount) As Integer
		
		' Each pass is one round. From round 2 on, groups are merged first, so the loop ends after
		' the round that searched a single merged group.
		Do While AreaGroupCount > 1 Or AreaGroupRound = 0
			
			' Only reached at the top of the second pass. It stops before any merge, so the
			' round-1 results stand as they are.
			If AreaGroupRound = 1 And OnlyOneRound Then
				Exit Do
			End If
			
			AreaGroupRound = AreaGroupRound + 1
			' Each round gets its own result list. The first try of the next round reads it back
			' through AreaGroupRound - 1.
			tempSimpleList(AreaGroupRound) = New SimpleList
			
			If AreaGroupRound > 1 Then
				
				MergeAreaGroups()
				
				' A regime with a production bonus under 100 merges twice per round and so
				' finishes in fewer rounds. For example, a bonus of 80 merges twice and a bonus of
				' 150 merges once.
				If game.Data.RegimeObj(game.Data.Turn).ProdBonus < 250 Then
					If game.Data.RegimeObj(game.Data.Turn).ProdBonus < 100 Then
						If AreaGroupCount > 1 Then
							MergeAreaGroups()
						End If
					End If
				End If
				
			End If
			' The number of fine-tuning passes depends on the bonus. Pass 1 changes the start
			' step, and each further pass changes one later step. With a bonus of 120 there are 4
			' passes, so the fifth path step is never tuned directly.
			If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 250 Then
				FindBestStrategy_MaxRegimes = 5
			ElseIf game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then 
				FindBestStrategy_MaxRegimes = 4
			Else
				FindBestStrategy_MaxRegimes = 3
			End If
			
			' CurrentAreaGroup is a field, not a local. The helper calls below read it to limit
			' their work to this group's areas.
			For CurrentAreaGroup = 1 To AreaGroupCount
				
				SetAreaExtraVP()
				
				' Per-group search state is reset here. The history holds 5000 plans, one slot per
				' try, so MaxSearch must stay under 5000.
				ReDim TempGroupTarget(GroupCounter)
				ReDim Preserve CorpsLoc(GroupCounter)
				
				TempStrategyCounter = 0
				BestStrategy = Nothing
				ReDim HistoryMove(4999)
				HistoryMoveCounter = 0
				HistoryScoreList = New SimpleList
				
				Dim TempRandomStrategy As System.Random
				' The generator is seeded per area group, round, turn and map size, so repeated
				' runs on the same state explore the same candidates.
				TempRandomStrategy = New Random(CurrentAreaGroup * STRATEGY_MOVEDIVIDER + game.Data.Round * 1000 + game.Data.Turn + game.Data.MapObj(0).MapWidth + game.Data.MapObj(0).MapHeight)
				
				' The sentinels make the first scored plan always become the best. OkScore = 99999
				' lets the stay-put branch fire on try 2.
				BestScore = -999999
				OpGroup = -1
				LastEventCounter = 99999
				OkScore = 99999
				' The try budget is split across area groups and halved for a defender. If the
				' budget were 600 with 3 groups, an attacker gets 200 tries and a defender 100.
				' CInt rounds halves to even.
				MaxSearch = CInt(DIFFICULTY_LEVEL_STRATEGY_MOVES / AreaGroupCount)
				If Attacker = False Then
					MaxSearch = CInt(MaxSearch / 2)
				End If
				' This counts the groups starting in the current area group. It is at least 1
				' whenever the loop below handles a group, because the handled group is counted
				' too.
				Dim SameRegimeGroupCounter As Integer
				SameRegimeGroupCounter = 0
				For k = 0 To GroupCounter
					If AreaGroup(CorpsStartLoc(k)) = CurrentAreaGroup Then
						SameRegimeGroupCounter = SameRegimeGroupCounter + 1
					End If
				Next 
				If AILog Then
					AddLog("AREAGROUP " & Str(CurrentAreaGroup))
				End If
				' Counts area-group searches across all rounds; the count is only shown in the
				' progress text.
				StrategyCounter2 = StrategyCounter2 + 1
				Do While TempStrategyCounter < MaxSearch
					' A full garbage collection every 80 tries limits the memory held by discarded
					' candidate lists.
					If TempStrategyCounter Mod 80 = 0 Then
						System.GC.Collect()
					End If
					If AILog Then
						AddLog("STEPPY " & Str(TempStrategyCounter))
					End If
					' The progress display is refreshed only on every ROLEARMOUR-th try.
					If TempStrategyCounter Mod ROLEARMOUR = 0 Then
						game.EditObj.AIProgressMax = MaxSearch
						game.EditObj.AIProgressNow = TempStrategyCounter
						If AreaGroupCount > 1 Then
							game.EditObj.TempAIString = "Prelimenary initializations. Round " & Trim(Str(StrategyCounter2))
						Else
							game.EditObj.TempAIString = "Final initialization"
						End If
					End If
					' The counter is incremented before building, so the first try sees 1. The
					' branches below key off tries 1 and 2.
					TempStrategyCounter = TempStrategyCounter + 1
					Dim StrategyList As SimpleList
					StrategyList = New SimpleList
					
					' Owners are reread from the hex at each area's centre on every try, so each
					' candidate is built against the current map owners.
					ReDim AreaOwner(AreaCount)
					For r = 1 To AreaCount
						AreaOwner(r) = game.Data.MapObj(0).HexObj(AreaCenter(r).x, AreaCenter(r).y).Regime
					Next r
					
					' The friendly supply computed for the current position is copied into
					' StartFriendlySupply as a baseline for this try.
					ReDim FriendlySupply(AreaCount)
					'---Ok, Obe være strategi
					GetStrategyScore_FriendlySupply(0)
					ReDim StartFriendlySupply(AreaCount)
					For r = 1 To AreaCount
						StartFriendlySupply(r) = FriendlySupply(r)
					Next 
					
					' Groups outside this area group, or with TempGroupHQ below -1, get no move
					' entry in this try.
					For k = 0 To GroupCounter
						
						If AreaGroup(CorpsStartLoc(k)) = CurrentAreaGroup And TempGroupHQ(k) >= - 1 Then
							
							' Zero means no target chosen yet. The chaining step further down
							' turns zeros into repeats of the previous step.
							AreaTarget1 = 0
							OkCurrentGroupTarget = 0
							OkSecondTarget = 0
							OkThirdTarget = 0
							UseAreaAsTarget2 = 0
							UseAreaAsTarget3 = 0
							
							TempR = 0
							TempVPGroup = k
							Dim EventOverride As Integer
							EventOverride = 0
							' A group whose HQ's historical unit has a TempAttack or TempDefend
							' area follows that event order. The event order takes precedence over
							' all search modes for every try.
							If TempGroupHQ(k) > - 1 Then
								HisArea = game.Data.UnitObj(TempGroupHQ(k)).Historical
								If HisArea > - 1 Then
									If game.Data.HistoricalUnitObj(HisArea).TempAttack > - 1 Or game.Data.HistoricalUnitObj(HisArea).TempDefend > - 1 Then
										EventOverride = 1
									End If
								End If
							End If
							If EventOverride = 1 Then
								If AILog Then
									AddLog("event override: " & GroupName(k))
								End If
								' A random five-step chain from the start area is built first. It
								' stays as the fallback when no event target replaces it.
								HisArea = game.Data.UnitObj(GetGroupHQ(k)).Historical
								If HisArea > - 1 Then
									AreaTarget1 = CorpsStartLoc(k)
									If AreaTarget1 > 0 Then
										OkCurrentGroupTarget = GetRandomAreaNeighbour(AreaTarget1, - 1, - 1, - 1, - 1, - 1, k, True, CurrentAreaGroup)
										If OkCurrentGroupTarget > 0 Then
											OkSecondTarget = GetRandomAreaNeighbour(OkCurrentGroupTarget, AreaTarget1, - 1, - 1, - 1, - 1, - 1, True, CurrentAreaGroup)
											If OkSecondTarget > 0 Then
												OkThirdTarget = GetRandomAreaNeighbour(OkSecondTarget, AreaTarget1, OkCurrentGroupTarget, - 1, - 1, - 1, - 1, True, CurrentAreaGroup)
												If OkThirdTarget > 0 Then
													UseAreaAsTarget2 = GetRandomAreaNeighbour(OkThirdTarget, AreaTarget1, OkCurrentGroupTarget, OkSecondTarget, - 1, - 1, - 1, False, CurrentAreaGroup)
													If UseAreaAsTarget2 > 0 Then
														UseAreaAsTarget3 = GetRandomAreaNeighbour(UseAreaAsTarget2, AreaTarget1, OkCurrentGroupTarget, OkSecondTarget, OkThirdTarget, - 1, - 1, False, CurrentAreaGroup)
													End If
												End If
											End If
										End If
									End If
									' The stance is 1 when the draw exceeds
									' STRATEGY_MINIMUMEPATURN, otherwise 3. A TempStance at or
									' above zero overrides it further down.
									If TempRandomStrategy.Next(0, 100) > STRATEGY_MINIMUMEPATURN Then
										TempR = 1
									Else
										TempR = 3
									End If
									' Records the try of the latest event-driven group. The
									' random-movement branch checks whether it is still 1.
									LastEventCounter = TempStrategyCounter
									If HisArea > - 1 Then
										' Defend-only order: the path to the defend area is spread
										' over the five steps. Counter is the last index, so a
										' short path repeats its end. For example, Counter = 1
										' gives p0, p1, p1, p1, p1. With no path the group heads
										' straight for the defend area.
										If game.Data.HistoricalUnitObj(HisArea).TempAttack = - 1 Then
											If game.Data.HistoricalUnitObj(HisArea).TempDefend > - 1 Then
												Dim TempSimpleList3 As SimpleList
												TempSimpleList3 = GetAreaToAreaPath(AreaTarget1, GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(HisArea).TempDefend))
												If TempSimpleList3.Counter > - 1 Then
													If TempSimpleList3.Counter = 0 Then
														OkCurrentGroupTarget = TempSimpleList3.Id(0)
														
														OkSecondTarget = OkCurrentGroupTarget
														OkThirdTarget = OkCurrentGroupTarget
														UseAreaAsTarget2 = OkCurrentGroupTarget
														UseAreaAsTarget3 = OkCurrentGroupTarget
													End If
													If TempSimpleList3.Counter = 1 Then
														OkCurrentGroupTarget = TempSimpleList3.Id(0)
														
														OkSecondTarget = TempSimpleList3.Id(1)
														OkThirdTarget = OkSecondTarget
														UseAreaAsTarget2 = OkThirdTarget
														UseAreaAsTarget3 = UseAreaAsTarget2
													End If
													If TempSimpleList3.Counter = 2 Then
														OkCurrentGroupTarget = TempSimpleList3.Id(0)
														
														OkSecondTarget = TempSimpleList3.Id(1)
														OkThirdTarget = TempSimpleList3.Id(2)
														UseAreaAsTarget2 = OkThirdTarget
														UseAreaAsTarget3 = UseAreaAsTarget2
													End If
													If TempSimpleList3.Counter = 3 Then
														OkCurrentGroupTarget = TempSimpleList3.Id(0)
														
														OkSecondTarget = TempSimpleList3.Id(1)
														OkThirdTarget = TempSimpleList3.Id(2)
														UseAreaAsTarget2 = TempSimpleList3.Id(3)
														UseAreaAsTarget3 = UseAreaAsTarget2
													End If
													If TempSimpleList3.Counter > 3 Then
														OkCurrentGroupTarget = TempSimpleList3.Id(0)
														
														OkSecondTarget = TempSimpleList3.Id(1)
														OkThirdTarget = TempSimpleList3.Id(2)
														UseAreaAsTarget2 = TempSimpleList3.Id(3)
														UseAreaAsTarget3 = TempSimpleList3.Id(4)
													End If
												Else
													OkCurrentGroupTarget = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(HisArea).TempDefend)
													
													OkSecondTarget = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(HisArea).TempDefend)
													OkThirdTarget = OkSecondTarget
													UseAreaAsTarget2 = OkSecondTarget
													UseAreaAsTarget3 = OkSecondTarget
												End If
											End If
										Else
											' Attack order whose defend area differs from the
											' start: the path to the defend area comes first and
											' the attack area fills the steps after it. For
											' example, Counter = 0 gives p0, A, A, A, A. A missing
											' attack area falls back to the defend area.
											If (AreaTarget1 <> GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(HisArea).TempDefend) And game.Data.HistoricalUnitObj(HisArea).TempDefend > - 1) Then
												Dim TempSimpleList3 As SimpleList
												TempSimpleList3 = GetAreaToAreaPath(AreaTarget1, GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(HisArea).TempDefend))
												If TempSimpleList3.Counter > - 1 Then
													If TempSimpleList3.Counter = 0 Then
														OkCurrentGroupTarget = TempSimpleList3.Id(0)
														
														OkSecondTarget = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(HisArea).TempAttack)
														OkThirdTarget = OkSecondTarget
														UseAreaAsTarget2 = OkSecondTarget
														UseAreaAsTarget3 = OkSecondTarget
													End If
													If TempSimpleList3.Counter = 1 Then
														OkCurrentGroupTarget = TempSimpleList3.Id(0)
														
														OkSecondTarget = TempSimpleList3.Id(1)
														OkThirdTarget = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(HisArea).TempAttack)
														UseAreaAsTarget2 = OkThirdTarget
														UseAreaAsTarget3 = UseAreaAsTarget2
													End If
													If TempSimpleList3.Counter = 2 Then
														OkCurrentGroupTarget = TempSimpleList3.Id(0)
														
														OkSecondTarget = TempSimpleList3.Id(1)
														OkThirdTarget = TempSimpleList3.Id(2)
														UseAreaAsTarget2 = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(HisArea).TempAttack)
														UseAreaAsTarget3 = UseAreaAsTarget2
													End If
													If TempSimpleList3.Counter = 3 Then
														OkCurrentGroupTarget = TempSimpleList3.Id(0)
														
														OkSecondTarget = TempSimpleList3.Id(1)
														OkThirdTarget = TempSimpleList3.Id(2)
														UseAreaAsTarget2 = TempSimpleList3.Id(3)
														UseAreaAsTarget3 = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(HisArea).TempAttack)
													End If
													If TempSimpleList3.Counter > 3 Then
														OkCurrentGroupTarget = TempSimpleList3.Id(0)
														
														OkSecondTarget = TempSimpleList3.Id(1)
														OkThirdTarget = TempSimpleList3.Id(2)
														UseAreaAsTarget2 = TempSimpleList3.Id(3)
														UseAreaAsTarget3 = TempSimpleList3.Id(4)
													End If
												Else
													OkCurrentGroupTarget = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(HisArea).TempDefend)
													OkSecondTarget = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(HisArea).TempAttack)
													If OkSecondTarget = - 1 Then
														OkSecondTarget = OkCurrentGroupTarget
													End If
													OkThirdTarget = OkSecondTarget
													UseAreaAsTarget2 = OkSecondTarget
													UseAreaAsTarget3 = OkSecondTarget
												End If
											Else
												' Otherwise the attack area is the destination and
												' the path to it fills the five steps in the same
												' way.
												Dim TempSimpleList3 As SimpleList
												TempSimpleList3 = GetAreaToAreaPath(AreaTarget1, GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(HisArea).TempAttack))
												If TempSimpleList3.Counter > - 1 Then
													If TempSimpleList3.Counter = 0 Then
														OkCurrentGroupTarget = TempSimpleList3.Id(0)
														
														OkSecondTarget = OkCurrentGroupTarget
														OkThirdTarget = OkCurrentGroupTarget
														UseAreaAsTarget2 = OkCurrentGroupTarget
														UseAreaAsTarget3 = OkCurrentGroupTarget
													End If
													If TempSimpleList3.Counter = 1 Then
														OkCurrentGroupTarget = TempSimpleList3.Id(0)
														
														OkSecondTarget = TempSimpleList3.Id(1)
														OkThirdTarget = OkSecondTarget
														UseAreaAsTarget2 = OkThirdTarget
														UseAreaAsTarget3 = OkThirdTarget
													End If
													If TempSimpleList3.Counter = 2 Then
														OkCurrentGroupTarget = TempSimpleList3.Id(0)
														
														OkSecondTarget = TempSimpleList3.Id(1)
														OkThirdTarget = TempSimpleList3.Id(2)
														UseAreaAsTarget2 = OkThirdTarget
														UseAreaAsTarget3 = OkThirdTarget
													End If
													If TempSimpleList3.Counter = 3 Then
														OkCurrentGroupTarget = TempSimpleList3.Id(0)
														
														OkSecondTarget = TempSimpleList3.Id(1)
														OkThirdTarget = TempSimpleList3.Id(2)
														UseAreaAsTarget2 = TempSimpleList3.Id(3)
														UseAreaAsTarget3 = UseAreaAsTarget2
													End If
													If TempSimpleList3.Counter > 3 Then
														OkCurrentGroupTarget = TempSimpleList3.Id(0)
														
														OkSecondTarget = TempSimpleList3.Id(1)
														OkThirdTarget = TempSimpleList3.Id(2)
														UseAreaAsTarget2 = TempSimpleList3.Id(3)
														UseAreaAsTarget3 = TempSimpleList3.Id(4)
													End If
												Else
													OkCurrentGroupTarget = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(HisArea).TempAttack)
													
													OkSecondTarget = OkCurrentGroupTarget
													OkThirdTarget = OkSecondTarget
													UseAreaAsTarget2 = OkSecondTarget
													UseAreaAsTarget3 = OkSecondTarget
												End If
											End If
										End If
										If game.Data.HistoricalUnitObj(HisArea).TempStance > - 1 Then
											TempR = game.Data.HistoricalUnitObj(HisArea).TempStance
										End If
									End If
								End If
							ElseIf (EventOverride = 0 And OkScore >= TempStrategyCounter And TempStrategyCounter > 1) Then 
								If AILog Then
									AddLog("stayput: " & GroupName(k))
								End If
								OkScore = TempStrategyCounter
								AreaTarget1 = CorpsStartLoc(k)
								OkCurrentGroupTarget = AreaTarget1
								OkSecondTarget = AreaTarget1
								OkThirdTarget = AreaTarget1
								UseAreaAsTarget2 = AreaTarget1
								
								TempR = 1
							ElseIf (TempStrategyCounter < System.Math.Min(100, MaxSearch / 4) And AreaGroupRound = 1) Or (LastEventCounter = 1) Then 
								If AILog Then
									AddLog("random movement: " & GroupName(k))
								End If
								'---random moves, første runde
								AreaTarget1 = CorpsStartLoc(k)
								If AreaTarget1 > 0 Then
									OkCurrentGroupTarget = GetRandomAreaNeighbour(AreaTarget1, - 1, - 1, - 1, - 1, - 1, k, True, CurrentAreaGroup)
									If OkCurrentGroupTarget > 0 Then
										OkSecondTarget = GetRandomAreaNeighbour(OkCurrentGroupTarget, AreaTarget1, - 1, - 1, - 1, - 1, k, True, CurrentAreaGroup)
										If OkSecondTarget > 0 Then
											OkThirdTarget = GetRandomAreaNeighbour(OkSecondTarget, AreaTarget1, OkCurrentGroupTarget, - 1, - 1, - 1, k, True, CurrentAreaGroup)
											If OkThirdTarget > 0 Then
												UseAreaAsTarget2 = GetRandomAreaNeighbour(OkThirdTarget, AreaTarget1, OkCurrentGroupTarget, OkSecondTarget, - 1, - 1, k, True, CurrentAreaGroup)
												If UseAreaAsTarget2 > 0 Then
													UseAreaAsTarget3 = GetRandomAreaNeighbour(UseAreaAsTarget2, AreaTarget1, OkCurrentGroupTarget, OkSecondTarget, OkThirdTarget, - 1, k, True, CurrentAreaGroup)
												End If
											End If
										End If
									End If
								End If
								' An attacker always gets stance 3. A defender gets stance 1 on a
								' draw over 40 (about 60%). On a draw over 90 (about 10%) the
								' defender's first step is its start area. A stationary group
								' always ends on stance 1.
								If TempRandomStrategy.Next(0, 100) > STRATEGY_MINIMUMEPATURN Then
									TempR = 1
								Else
									TempR = 3
								End If
								If Attacker = True Then
									TempR = 3
								End If
								If (Attacker = False And TempRandomStrategy.Next(0, 100) > 40) Then
									TempR = 1
								End If
								If Attacker = False And TempRandomStrategy.Next(0, 100) > 90 Then
									OkCurrentGroupTarget = AreaTarget1
									TempR = 1
								End If
								If AreaTarget1 = OkCurrentGroupTarget Then
									TempR = 1
								End If
							Else
								If AILog Then
									AddLog("take move from previous strategy: " & GroupName(k))
								End If
								
								' Evolutionary mode: a plan is taken from the history list and
								' this group's part of it is copied whole, partly or not at all.
								AreaTarget1 = CorpsStartLoc(k)
								
								Dim BestMoves As Single
								BestMoves = 1
								' Reseeding replaces TempRandomStrategy for the rest of this try
								' and for later tries. All later draws in this area group follow
								' this seed.
								TempRandomStrategy = New Random(CInt((TempStrategyCounter + CLng(game.Data.Round) * 6540 * (CLng(game.Data.Turn) * 500)) Mod Integer.MaxValue))
								
								' The fourth root of a uniform draw leans toward 1. A draw of
								' 0.0625 gives 0.5, and 0.5 gives about 0.84. Higher values let
								' the history walk below stop closer to the top entry.
								BestMoves = Math.Sqrt(Math.Sqrt(TempRandomStrategy.Next(0, 100000) / 100000))
								UseRandomEventHistory = 0
								' Mode 1 runs when the first draw is under STRATEGY_MOVEDIVIDER.
								' Otherwise a second, independent draw above it picks mode 2, and
								' any other result picks mode 3.
								If TempRandomStrategy.Next(0, 100) < STRATEGY_MOVEDIVIDER Then
									'Mode 1
									If Rnd() > 0.5 Then
										BestMoves = 1
									End If
									If AILog Then
										AddLog("MODE: Mix old record with top record")
									End If
								ElseIf TempRandomStrategy.Next(0, 100) > STRATEGY_MOVEDIVIDER Then 
									'Mode 2
									BestMoves = 1
									If AILog Then
										AddLog("MODE: Mutate top record")
									End If
								Else
									'Mode 3
									BestMoves = Math.Sqrt(Math.Sqrt(TempRandomStrategy.Next(0, 100) / 100))
									If AILog Then
										AddLog("MODE: Mix old record with other old record")
									End If
								End If
								
								Dim RandomSelectedNr As Integer
								' The walk starts at the last index. It stops at the first entry
								' whose weight, scaled between entry 0 and the last entry, is at
								' most BestMoves. For example, weights 100, 200, 300 with
								' BestMoves 0.84 skip index 2 (1.0) and pick index 1 (0.5). With
								' an empty list the loop never runs and the targets stay zero.
								For RandomSelectedNr = HistoryScoreList.Counter To 0 Step - 1
									Dim WeightMax As Integer
									WeightMax = HistoryScoreList.Weight(HistoryScoreList.Counter) - HistoryScoreList.Weight(0)
									Dim RelativeScore As Single
									' Equal weights give WeightMax = 0. Every entry then scores 0,
									' so the last index is picked.
									If WeightMax > 0 Then
										RelativeScore = (HistoryScoreList.Weight(RandomSelectedNr) - HistoryScoreList.Weight(0)) / WeightMax
									Else
										RelativeScore = 0
									End If
									If RelativeScore <= BestMoves Then
										If AILog Then
											AddLog("historic record number " & Str(RandomSelectedNr) & " with score = " & Str(HistoryScoreList.Weight(RandomSelectedNr)))
										End If
										
										Dim Historycounter As Integer
										Historycounter = HistoryScoreList.Id(RandomSelectedNr)
										If Historycounter > - 1 Then
											ok = HistoryMove(Historycounter).FindNr(k + 99000, - 1, - 1, - 1, - 1, - 1)
											HistoryVPNr = HistoryMove(Historycounter).FindNr(k + 199000, - 1, - 1, - 1, - 1, - 1)
											' Keeps the stored stance of the picked plan in 80% of
											' draws; otherwise it is a coin flip between 1 and 3.
											If ok > - 1 And TempRandomStrategy.Next(0, 100) < 80 Then
												TempR = HistoryMove(Historycounter).Data1(ok)
											Else
												If Rnd() > 0.5 Then
													TempR = 1
												Else
													TempR = 3
												End If
											End If
											If Attacker = True Then
												TempR = 3
											End If
											If Attacker = False And TempRandomStrategy.Next(0, 100) > 90 Then
												TempR = 1
											End If
											ok = HistoryMove(Historycounter).FindNr(k, - 1, - 1, - 1, - 1, - 1)
											If ok > - 1 Then
												' The chance of copying the whole stored move is 100
												' - min(50, 200 / groups) percent. With 2 groups
												' that is 50%; with 8 groups, 200 / 8 = 25, so about
												' 75%.
												If Rnd() * 100 > System.Math.Min(50, 200 * (1 / SameRegimeGroupCounter)) Then
													If AILog Then
														AddLog("copies full move")
													End If
													OkCurrentGroupTarget = HistoryMove(Historycounter).Data1(ok)
													OkSecondTarget = HistoryMove(Historycounter).Data2(ok)
													OkThirdTarget = HistoryMove(Historycounter).Data3(ok)
													UseAreaAsTarget2 = HistoryMove(Historycounter).Data4(ok)
													UseAreaAsTarget3 = HistoryMove(Historycounter).Data5(ok)
												ElseIf Rnd() * 100 < 50 / AreaGroupRound Or UseRandomEventHistory = 1 Then 
													If AILog Then
														AddLog("random/scripted")
													End If
													OkCurrentGroupTarget = GetRandomAreaNeighbour(AreaTarget1, - 1, - 1, - 1, - 1, - 1, k, True, CurrentAreaGroup)
													If AreaTarget1 = OkCurrentGroupTarget Then
														TempR = 1
													End If
													If OkCurrentGroupTarget > 0 Then
														OkSecondTarget = GetRandomAreaNeighbour(OkCurrentGroupTarget, AreaTarget1, - 1, - 1, - 1, - 1, k, True, CurrentAreaGroup)
														If OkSecondTarget > 0 Then
															OkThirdTarget = GetRandomAreaNeighbour(OkSecondTarget, AreaTarget1, OkCurrentGroupTarget, - 1, - 1, - 1, k, True, CurrentAreaGroup)
															If OkThirdTarget > 0 Then
																UseAreaAsTarget2 = GetRandomAreaNeighbour(OkThirdTarget, AreaTarget1, OkCurrentGroupTarget, OkSecondTarget, - 1, - 1, k, True, CurrentAreaGroup)
																If UseAreaAsTarget2 > 0 Then
																	UseAreaAsTarget3 = GetRandomAreaNeighbour(UseAreaAsTarget2, AreaTarget1, OkCurrentGroupTarget, OkSecondTarget, OkThirdTarget, - 1, k, True, CurrentAreaGroup)
																End If
															End If
														End If
													End If
												ElseIf Rnd() * 100 < 50 / System.Math.Max(1, AreaGroupRound / 2) Then 
													If AILog Then
														AddLog("copies 1 moves from previous")
													End If
													OkCurrentGroupTarget = HistoryMove(Historycounter).Data1(ok)
													If OkCurrentGroupTarget > 0 Then
														OkSecondTarget = GetRandomAreaNeighbour(OkCurrentGroupTarget, AreaTarget1, - 1, - 1, - 1, - 1, k, True, CurrentAreaGroup)
														If OkSecondTarget > 0 Then
															OkThirdTarget = GetRandomAreaNeighbour(OkSecondTarget, AreaTarget1, OkCurrentGroupTarget, - 1, - 1, - 1, k, True, CurrentAreaGroup)
															If OkThirdTarget > 0 Then
																UseAreaAsTarget2 = GetRandomAreaNeighbour(OkThirdTarget, AreaTarget1, OkCurrentGroupTarget, OkSecondTarget, - 1, - 1, k, True, CurrentAreaGroup)
																If UseAreaAsTarget2 > 0 Then
																	UseAreaAsTarget3 = GetRandomAreaNeighbour(UseAreaAsTarget2, AreaTarget1, OkCurrentGroupTarget, OkSecondTarget, OkThirdTarget, - 1, k, True, CurrentAreaGroup)
																End If
															End If
														End If
													End If
												ElseIf Rnd() * 100 < 50 / System.Math.Max(1, AreaGroupRound / 3) Then 
													If AILog Then
														AddLog("copies 2 moves from previous")
													End If
													OkCurrentGroupTarget = HistoryMove(Historycounter).Data1(ok)
													OkSecondTarget = HistoryMove(Historycounter).Data2(ok)
													If OkSecondTarget > 0 Then
														OkThirdTarget = GetRandomAreaNeighbour(OkSecondTarget, AreaTarget1, OkCurrentGroupTarget, - 1, - 1, - 1, k, True, CurrentAreaGroup)
														If OkThirdTarget > 0 Then
															UseAreaAsTarget2 = GetRandomAreaNeighbour(OkThirdTarget, AreaTarget1, OkCurrentGroupTarget, OkSecondTarget, - 1, - 1, k, True, CurrentAreaGroup)
															If UseAreaAsTarget2 > 0 Then
																UseAreaAsTarget3 = GetRandomAreaNeighbour(UseAreaAsTarget2, AreaTarget1, OkCurrentGroupTarget, OkSecondTarget, OkThirdTarget, - 1, k, True, CurrentAreaGroup)
															End If
														End If
													End If
												ElseIf TempRandomStrategy.Next(0, 100) < STRATEGY_MINIMUMEPATURN Then 
													If AILog Then
														AddLog("copies 3 moves from previous")
													End If
													OkCurrentGroupTarget = HistoryMove(Historycounter).Data1(ok)
													OkSecondTarget = HistoryMove(Historycounter).Data2(ok)
													OkThirdTarget = HistoryMove(Historycounter).Data3(ok)
													If OkThirdTarget > 0 Then
														UseAreaAsTarget2 = GetRandomAreaNeighbour(OkThirdTarget, AreaTarget1, OkCurrentGroupTarget, OkSecondTarget, - 1, - 1, k, True, CurrentAreaGroup)
														If UseAreaAsTarget2 > 0 Then
															UseAreaAsTarget3 = GetRandomAreaNeighbour(UseAreaAsTarget2, AreaTarget1, OkCurrentGroupTarget, OkSecondTarget, OkThirdTarget, - 1, k, True, CurrentAreaGroup)
														End If
													End If
												Else
													If AILog Then
														AddLog("copies 4 moves from previous")
													End If
													OkCurrentGroupTarget = HistoryMove(Historycounter).Data1(ok)
													OkSecondTarget = HistoryMove(Historycounter).Data2(ok)
													OkThirdTarget = HistoryMove(Historycounter).Data3(ok)
													UseAreaAsTarget2 = HistoryMove(Historycounter).Data4(ok)
													If UseAreaAsTarget2 > 0 Then
														UseAreaAsTarget3 = GetRandomAreaNeighbour(UseAreaAsTarget2, AreaTarget1, OkCurrentGroupTarget, OkSecondTarget, OkThirdTarget, - 1, k, True, CurrentAreaGroup)
													End If
												End If
												If Attacker = False And TempRandomStrategy.Next(0, 100) > 90 Then
													OkCurrentGroupTarget = AreaTarget1
													TempR = 1
												End If
											End If
										End If
										' Only the first history entry that passes the threshold
										' is used.
										Exit For
									End If
								Next 
							End If
							
							Dim TempArea1 As Integer
							TempArea1 = - 1
							' Round 1, try 1 and later rounds, try 2 rebuild the plan from the
							' orders stored on the group HQ. These orders are AIAttack, AIDefend
							' and AIFollowup. They replace whatever the branches above chose, but
							' only when all three fit within AreaCount.
							If EventOverride = 0 And (TempStrategyCounter = 1 And AreaGroupRound = 1 Or TempStrategyCounter = 2 And AreaGroupRound > 1) Then
								If AILog Then
									AddLog("give previous round moves: " & GroupName(k))
								End If
								TempArea1 = GetGroupHQ(k)
								If TempArea1 > - 1 Then
									If game.Data.UnitObj(TempArea1).AIAttack <= AreaCount And game.Data.UnitObj(TempArea1).AIDefend <= AreaCount And game.Data.UnitObj(TempArea1).AIFollowup <= AreaCount Then
										If game.Data.UnitObj(TempArea1).AIAttack > - 1 Then
											If Not AreaIsExtra(game.Data.UnitObj(TempArea1).AIAttack) Then
												If GetRegime(AreaOwner(game.Data.UnitObj(TempArea1).AIAttack)) = GetGameDataTurn() Then
													'So, actually GROUP is a IN a FRIENDLY area right now. That probaby means we are a Defender.
													If CorpsStartLoc(k) = game.Data.UnitObj(TempArea1).AIAttack Then
														OkCurrentGroupTarget = game.Data.UnitObj(TempArea1).AIFollowup
														If OkCurrentGroupTarget > - 1 Then
															If AreaIsExtra(OkCurrentGroupTarget) Then
																OkCurrentGroupTarget = - 1
															End If
														End If
														If OkCurrentGroupTarget = - 1 Then
															OkCurrentGroupTarget = GetRandomAreaNeighbour(AreaTarget1, - 1, - 1, - 1, - 1, - 1, k, True, CurrentAreaGroup)
														End If
														OkSecondTarget = GetRandomAreaNeighbour(OkCurrentGroupTarget, - 1, - 1, - 1, - 1, - 1, - 1, True, CurrentAreaGroup)
													Else
														OkCurrentGroupTarget = game.Data.UnitObj(TempArea1).AIAttack
														OkSecondTarget = game.Data.UnitObj(TempArea1).AIFollowup
														If OkSecondTarget > - 1 Then
															If AreaIsExtra(OkSecondTarget) Then
																OkSecondTarget = - 1
															End If
														End If
														If OkSecondTarget = - 1 Then
															OkSecondTarget = GetRandomAreaNeighbour(OkCurrentGroupTarget, - 1, - 1, - 1, - 1, - 1, k, True, CurrentAreaGroup)
														End If
													End If
												Else
													OkCurrentGroupTarget = game.Data.UnitObj(TempArea1).AIAttack
													OkSecondTarget = game.Data.UnitObj(TempArea1).AIFollowup
													If OkSecondTarget > - 1 Then
														If AreaIsExtra(OkSecondTarget) Then
															OkSecondTarget = - 1
														End If
													End If
													If OkSecondTarget = - 1 Then
														OkSecondTarget = GetRandomAreaNeighbour(OkCurrentGroupTarget, - 1, - 1, - 1, - 1, - 1, k, True, CurrentAreaGroup)
													End If
												End If
											End If
										ElseIf game.Data.UnitObj(TempArea1).AIDefend > - 1 Then 
											If Not AreaIsExtra(game.Data.UnitObj(TempArea1).AIDefend) Then
												' A friendly defend area is held for two steps. With
												' attack style 3 the group goes from the defend area
												' to the attack area; other styles use two random
												' steps.
												If GetRegime(AreaOwner(game.Data.UnitObj(TempArea1).AIDefend)) = GetGameDataTurn() Then
													OkCurrentGroupTarget = game.Data.UnitObj(TempArea1).AIDefend
													OkSecondTarget = game.Data.UnitObj(TempArea1).AIDefend
												Else
													If 3 = game.Data.UnitObj(TempArea1).AIAttackStyle Then
														OkCurrentGroupTarget = game.Data.UnitObj(TempArea1).AIDefend
														OkSecondTarget = game.Data.UnitObj(TempArea1).AIAttack
														If OkSecondTarget > - 1 Then
															If AreaIsExtra(OkSecondTarget) Then
																OkSecondTarget = - 1
															End If
														End If
														If OkSecondTarget = - 1 Then
															OkSecondTarget = GetRandomAreaNeighbour(OkCurrentGroupTarget, - 1, - 1, - 1, - 1, - 1, k, True, CurrentAreaGroup)
														End If
													Else
														OkCurrentGroupTarget = GetRandomAreaNeighbour(AreaTarget1, - 1, - 1, - 1, - 1, - 1, k, True, CurrentAreaGroup)
														OkSecondTarget = GetRandomAreaNeighbour(OkCurrentGroupTarget, - 1, - 1, - 1, - 1, - 1, k, True, CurrentAreaGroup)
													End If
												End If
											End If
										End If
										If OkSecondTarget > 0 Then
											OkThirdTarget = GetRandomAreaNeighbour(OkSecondTarget, - 1, - 1, - 1, - 1, - 1, k, True, CurrentAreaGroup)
											If OkThirdTarget > 0 Then
												UseAreaAsTarget2 = GetRandomAreaNeighbour(OkThirdTarget, - 1, - 1, - 1, - 1, - 1, k, True, CurrentAreaGroup)
												If UseAreaAsTarget2 > 0 Then
													UseAreaAsTarget3 = GetRandomAreaNeighbour(UseAreaAsTarget2, - 1, - 1, - 1, - 1, - 1, k, True, CurrentAreaGroup)
												End If
											End If
										End If
										' The stored attack style becomes the stance, raised to at
										' least 1.
										TempR = game.Data.UnitObj(TempArea1).AIAttackStyle
										If TempR < 1 Then
											TempR = 1
										End If
									End If
								End If
							ElseIf EventOverride = 0 And (TempStrategyCounter = 1 And AreaGroupRound > 1) Then 
								If AILog Then
									AddLog("from last areagroupround: " & GroupName(k))
								End If
								TempArea1 = tempSimpleList(AreaGroupRound - 1).FindNr(k, - 1, - 1, - 1, - 1, - 1)
								If TempArea1 > - 1 Then
									OkCurrentGroupTarget = tempSimpleList(AreaGroupRound - 1).Data1(TempArea1)
									OkSecondTarget = tempSimpleList(AreaGroupRound - 1).Data2(TempArea1)
									OkThirdTarget = tempSimpleList(AreaGroupRound - 1).Data3(TempArea1)
									UseAreaAsTarget2 = tempSimpleList(AreaGroupRound - 1).Data4(TempArea1)
									UseAreaAsTarget3 = tempSimpleList(AreaGroupRound - 1).Data5(TempArea1)
								End If
								TempArea1 = tempSimpleList(AreaGroupRound - 1).FindNr(k + 99000, - 1, - 1, - 1, - 1, - 1)
								If TempArea1 > - 1 Then
									TempR = tempSimpleList(AreaGroupRound - 1).Data1(TempArea1)
								End If
								TempArea1 = tempSimpleList(AreaGroupRound - 1).FindNr(k + 199000, - 1, - 1, - 1, - 1, - 1)
								If TempArea1 > - 1 Then
									TempVPGroup = tempSimpleList(AreaGroupRound - 1).Data1(TempArea1)
								End If
							End If
							
							' Group types above 5 always get stance 1, whatever was chosen above.
							If GroupType(k) > 5 Then
								TempR = 1
							End If
							
							' Moving into an area with no owner forces stance 3. This also applies
							' when the first step is friendly and the second is unowned. It
							' applies again when the first two steps are friendly and the third is
							' unowned.
							If OkCurrentGroupTarget > - 1 And AreaTarget1 <> OkCurrentGroupTarget Then
								If AreaOwner(OkCurrentGroupTarget) = - 1 Then
									TempR = 3
								End If
								If OkCurrentGroupTarget > - 1 Then
									If AreaOwner(OkCurrentGroupTarget) = game.Data.Turn And OkCurrentGroupTarget <> OkSecondTarget Then
										If AreaOwner(OkSecondTarget) = - 1 Then
											TempR = 3
										End If
										If AreaOwner(OkSecondTarget) = game.Data.Turn Then
											If OkThirdTarget > - 1 Then
												If AreaOwner(OkThirdTarget) = - 1 Then
													TempR = 3
												End If
											End If
										End If
									End If
								End If
							End If
							
							' Gaps are filled forward. For example, targets (12, 0, 0, 0, 0)
							' become all 12. A zero first step falls back to the start area.
							If OkCurrentGroupTarget = 0 Then
								OkCurrentGroupTarget = AreaTarget1
							End If
							If OkSecondTarget = 0 Then
								OkSecondTarget = OkCurrentGroupTarget
							End If
							If OkThirdTarget = 0 Then
								OkThirdTarget = OkSecondTarget
							End If
							If UseAreaAsTarget2 = 0 Then
								UseAreaAsTarget2 = OkThirdTarget
							End If
							If UseAreaAsTarget3 = 0 Then
								UseAreaAsTarget3 = UseAreaAsTarget2
							End If
							
							TempGroupTarget(k) = OkCurrentGroupTarget
							AreaTarget1 = CorpsStartLoc(k)
							' If no step count links the start and the first target (0, or over
							' 99), the whole path is reset to the start area so the plan never
							' holds an unreachable move.
							If (AreaSteps(AreaTarget1, OkCurrentGroupTarget) = 0 Or AreaSteps(AreaTarget1, OkCurrentGroupTarget) > 99) And AreaTarget1 <> OkCurrentGroupTarget Then
								If AILog Then
									AddLog("error override. stay put: " & GroupName(k))
								End If
								OkCurrentGroupTarget = AreaTarget1
								OkSecondTarget = AreaTarget1
								OkThirdTarget = AreaTarget1
								UseAreaAsTarget2 = AreaTarget1
								UseAreaAsTarget3 = AreaTarget1
								TempGroupTarget(k) = AreaTarget1
							End If
							' Checked last, so stance 1 for a stationary group overrides every
							' earlier stance rule.
							If AreaTarget1 = OkCurrentGroupTarget Then
								TempR = 1
							End If
							' Each group adds two entries: the move keyed by the group number, and
							' the stance keyed by the group number plus 99000. Later code reads
							' them back with FindNr.
							StrategyList.Add(k, 1, OkCurrentGroupTarget, OkSecondTarget, OkThirdTarget, UseAreaAsTarget2, UseAreaAsTarget3, False)
							StrategyList.Add(k + 99000, 1, TempR, 0, 0, 0, 0, False)
						End If
					Next k
					
					' Every group starting in this area group gets a VP-group entry from
					' GetHighestFuzzyVPGroup. Groups skipped by the HQ check get one too.
					For k = 0 To GroupCounter
						If AreaGroup(CorpsStartLoc(k)) = CurrentAreaGroup Then
							TempVPGroup = GetHighestFuzzyVPGroup(k)
							StrategyList.Add(k + 199000, 1, TempVPGroup, 0, 0, 0, 0, False)
						End If
					Next k
					
					' The last argument is the search progress, from just above 0 up to 1, passed
					' to the scoring.
					Score = GetStrategyScore(StrategyList, False, TempStrategyCounter / MaxSearch)
					
					If AILog = True Then
						AddLog("SCORE ====> " & Str(Score))
					End If
					
					' A plan scoring exactly the current best is not stored. The slot index still
					' advances, so history ids map one to one onto tries.
					If Score <> BestScore Then
						HistoryMove(HistoryMoveCounter) = StrategyList
						HistoryScoreList.Add(HistoryMoveCounter, Score, 0, 0, 0, 0, 0, False)
					End If
					HistoryMoveCounter = HistoryMoveCounter + 1
					HistoryScoreList.Sort()
					' After sorting, an index in the lower half of the list is picked. For
					' example, with Counter 460 and a draw of 30, 0.3 × 0.5 × 460 gives 69. Past
					' 450 entries the picked entry's id is removed, which keeps the list near that
					' size.
					TempK = TempRandomStrategy.Next(0, 100) / 100 * 0.5 * HistoryScoreList.Counter
					TempR = HistoryScoreList.Id(TempK)
					If HistoryScoreList.Counter > 450 Then
						If AILog Then
							AddLog("REMOVING NR " & Str(TempR) & " with score " & Str(HistoryScoreList.Weight(TempK)))
						End If
						HistoryScoreList.Remove(TempR)
					End If
					' Strictly greater, so on a tie the plan found first stays best.
					If Score > BestScore Then
						If AILog = True Then
							AddLog("NEW BEST SCORE = " & Str(Score))
						End If
						BestStrategy = StrategyList
						BestScore = Score
					Else
						If AILog = True Then
							AddLog("OLD BEST SCORE = " & Str(BestScore))
						End If
					End If
					
					' Written whether or not AILog is set, every STRATEGY_MOVEDIVIDER tries.
					If TempStrategyCounter Mod STRATEGY_MOVEDIVIDER = 0 Then
						AddLog(Str(TempStrategyCounter) & ") Bestscore=" & Str(BestScore) & ", CurrentScore = " & Str(Score))
					End If
				Loop 
				
				' The winning plan of each area group is added to this round's list. The list
				' collects moves, stances and VP groups of all groups for the next round to read.
				If Not IsNothing(BestStrategy) Then
					For k = 0 To BestStrategy.Counter
						
						'Store all info about the area group in tempSimpleList
						
						tempSimpleList(AreaGroupRound).Add(BestStrategy.Id(k), BestStrategy.Weight(k), BestStrategy.Data1(k), BestStrategy.Data2(k), BestStrategy.Data3(k), BestStrategy.Data4(k), BestStrategy.Data5(k), False)
						
					Next k
					
				End If
			Next CurrentAreaGroup
		Loop 
		' On a map without areas no area group was searched and no plan found: it stays empty.
		If IsNothing(BestStrategy) Then BestStrategy = New SimpleList
		
		AddLog("START SYSTEMATICAL CORTEX")
		
		' Fine-tuning starts from BestStrategy and BestScore as left by the last area group
		' searched. After a full run that is the single merged group.
		ReDim CorpsStrategic(GroupCounter)
		' The strategic budget comes from the air capacity of the best capital HQ. Without one,
		' the budget stays 0.
		OkScore = GetBestCapHQ(game.Data.Turn)
		If OkScore > - 1 Then
			MaxStrategicCost = game.Data.UnitObj(OkScore).AirCap
		End If
		
		ReDim TempCorpsStrategicBest(GroupCounter)
		For i = 1 To FindBestStrategy_MaxRegimes
			
			k = - 1
			EndMove = - 1
			' OkCurrentGroupTarget, OkSecondTarget, UseAreaAsTarget2 and OkScore now hold
			' candidate areas. EndMove indexes the current group's neighbours and AreaTarget1
			' holds the option count.
			OkCurrentGroupTarget = 9999
			AreaTarget1 = 0
			
			TempR = 1
			' Each iteration builds one candidate from a fresh copy of BestStrategy. Only one
			' group's path therefore differs from the best plan. Setting TempR to 1 requests
			' another iteration, and a pass ends on the first iteration that leaves it 0.
			Do While TempR = 1
				TempR = 0
				TempSimpleList2 = New SimpleList
				For k2 = 0 To BestStrategy.Counter
					TempSimpleList2.Add(BestStrategy.Id(k2), BestStrategy.Weight(k2), BestStrategy.Data1(k2), BestStrategy.Data2(k2), BestStrategy.Data3(k2), BestStrategy.Data4(k2), BestStrategy.Data5(k2), False)
				Next 
				
				If k = - 1 Then
					k = k + 1
				End If
				OkThirdTarget = TempSimpleList2.FindNr(k, - 1, - 1, - 1, - 1, - 1)
				If OkThirdTarget > - 1 Then
					' A group has neighbour count + 1 options. In pass 1 they are measured from
					' its start area and in pass i from its stored target i - 1. For example, with
					' 4 supply-border neighbours EndMove 0 to 3 picks a neighbour and 4 keeps the
					' area itself.
					If i = 1 Then
						AreaTarget1 = 1 + AreaSupplyBorderCount(CorpsStartLoc(k))
					End If
					If i = 2 Then
						AreaTarget1 = 1 + AreaSupplyBorderCount(TempSimpleList2.Data1(OkThirdTarget))
					End If
					If i = 3 Then
						AreaTarget1 = 1 + AreaSupplyBorderCount(TempSimpleList2.Data2(OkThirdTarget))
					End If
					If i = 4 Then
						AreaTarget1 = 1 + AreaSupplyBorderCount(TempSimpleList2.Data3(OkThirdTarget))
					End If
					If i = 5 Then
						AreaTarget1 = 1 + AreaSupplyBorderCount(TempSimpleList2.Data4(OkThirdTarget))
					End If
					' Once all options of the current group are tried, the pass moves to the next
					' group and restarts at EndMove -1.
					If EndMove >= AreaTarget1 Then
						k = k + 1
						If k <= GroupCounter Then
							If i = 1 Then
								AreaTarget1 = 1 + AreaSupplyBorderCount(CorpsStartLoc(k))
							End If
							If i = 2 Then
								AreaTarget1 = 1 + AreaSupplyBorderCount(TempSimpleList2.Data1(OkThirdTarget))
							End If
							If i = 3 Then
								AreaTarget1 = 1 + AreaSupplyBorderCount(TempSimpleList2.Data2(OkThirdTarget))
							End If
							If i = 4 Then
								AreaTarget1 = 1 + AreaSupplyBorderCount(TempSimpleList2.Data3(OkThirdTarget))
							End If
							If i = 5 Then
								AreaTarget1 = 1 + AreaSupplyBorderCount(TempSimpleList2.Data4(OkThirdTarget))
							End If
						End If
						EndMove = - 1
					End If
					If k <= GroupCounter And OkThirdTarget > - 1 Then
						UseRandomEventHistory = 0
						HisArea = - 1
						' Event-driven groups keep their scripted path and get no candidates.
						If TempGroupHQ(k) > - 1 Then
							HisArea = game.Data.UnitObj(TempGroupHQ(k)).Historical
							If HisArea > - 1 Then
								If game.Data.HistoricalUnitObj(HisArea).TempAttack > - 1 Or game.Data.HistoricalUnitObj(HisArea).TempDefend > - 1 Then
									UseRandomEventHistory = 1
								End If
							End If
						End If
						' From pass 2 on, candidates are only made for groups whose earlier steps
						' are distinct. One example is a group that left its start area on step 1.
						If UseRandomEventHistory = 0 And Not ((i > 1 And CorpsStartLoc(k) = TempSimpleList2.Data1(OkThirdTarget)) Or (i > 2 And TempSimpleList2.Data2(OkThirdTarget) = TempSimpleList2.Data1(OkThirdTarget))) AndAlso Not ((i > 3 And TempSimpleList2.Data2(OkThirdTarget) = TempSimpleList2.Data3(OkThirdTarget)) Or (i > 4 And TempSimpleList2.Data3(OkThirdTarget) = TempSimpleList2.Data4(OkThirdTarget))) Then
							EndMove = EndMove + 1
							' The last option keeps the read area. In pass 1 it also sets stance
							' 1, and a neighbour sets stance 3.
							If EndMove > AreaTarget1 - 1 And OkThirdTarget > - 1 Then
								If i = 1 Then
									OkScore = CorpsStartLoc(k)
								End If
								If i = 2 Then
									OkCurrentGroupTarget = TempSimpleList2.Data1(OkThirdTarget)
								End If
								If i = 3 Then
									OkSecondTarget = TempSimpleList2.Data2(OkThirdTarget)
								End If
								If i = 4 Then
									UseAreaAsTarget2 = TempSimpleList2.Data3(OkThirdTarget)
								End If
								If i = 5 Then
									OkSecondTarget = TempSimpleList2.Data4(OkThirdTarget)
								End If
								If i = 1 Then
									TempR = 1
								End If
							Else
								If i = 1 Then
									OkScore = AreaSupplyBorder(CorpsStartLoc(k), EndMove)
								End If
								OkThirdTarget = TempSimpleList2.FindNr(k, - 1, - 1, - 1, - 1, - 1)
								If OkThirdTarget > - 1 Then
									If i = 2 Then
										OkCurrentGroupTarget = AreaSupplyBorder(TempSimpleList2.Data1(OkThirdTarget), EndMove)
									End If
									If i = 3 Then
										OkSecondTarget = AreaSupplyBorder(TempSimpleList2.Data2(OkThirdTarget), EndMove)
									End If
									If i = 4 Then
										UseAreaAsTarget2 = AreaSupplyBorder(TempSimpleList2.Data3(OkThirdTarget), EndMove)
									End If
									If i = 5 Then
										OkSecondTarget = AreaSupplyBorder(TempSimpleList2.Data4(OkThirdTarget), EndMove)
									End If
								End If
								If i = 1 Then
									TempR = 3
								End If
							End If
							' Pass i rewrites target i and every later target with the chosen
							' area. The path therefore ends there; for example, pass 3 sets steps
							' 3 to 5 to the new area.
							If OkThirdTarget > - 1 Then
								If i = 1 Then
									TempSimpleList2.Data1(OkThirdTarget) = OkScore
									TempSimpleList2.Data2(OkThirdTarget) = OkScore
									TempSimpleList2.Data3(OkThirdTarget) = OkScore
									TempSimpleList2.Data4(OkThirdTarget) = OkScore
									TempSimpleList2.Data5(OkThirdTarget) = OkScore
								ElseIf i = 2 Then 
									TempSimpleList2.Data2(OkThirdTarget) = OkCurrentGroupTarget
									TempSimpleList2.Data3(OkThirdTarget) = OkCurrentGroupTarget
									TempSimpleList2.Data4(OkThirdTarget) = OkCurrentGroupTarget
									TempSimpleList2.Data5(OkThirdTarget) = OkCurrentGroupTarget
								ElseIf i = 3 Then
									TempSimpleList2.Data3(OkThirdTarget) = OkSecondTarget
									TempSimpleList2.Data4(OkThirdTarget) = OkSecondTarget
									TempSimpleList2.Data5(OkThirdTarget) = OkSecondTarget
								ElseIf i = 4 Then
									TempSimpleList2.Data4(OkThirdTarget) = UseAreaAsTarget2
									TempSimpleList2.Data5(OkThirdTarget) = UseAreaAsTarget2
								ElseIf i = 5 Then
									TempSimpleList2.Data5(OkThirdTarget) = OkSecondTarget
								End If
								' Only pass 1 changes the stance entry, stored under the group
								' number plus 99000.
								If i = 1 Then
									OkThirdTarget = TempSimpleList2.FindNr(k + 99000, - 1, - 1, - 1, - 1, - 1)
									If OkThirdTarget > - 1 Then
										TempSimpleList2.Data1(OkThirdTarget) = TempR
									End If
								End If
								
								CurrentAreaGroup = 1
								ReDim CorpsStrategic(GroupCounter)
								'Forces max MaxCost
								Dim StrategicCounter As Integer
								' The budget is counted in units of 50 air capacity; for example,
								' 500 gives 10.
								StrategicCounter = MaxStrategicCost / 50
								
								' Half the time the best strategic set so far is reused. The
								' budget drops to -1, so the draws below can only mark a group
								' whose start strength is under -1.
								If Rnd() < 0.5 Then
									For k2 = 0 To GroupCounter
										CorpsStrategic(k2) = TempCorpsStrategicBest(k2)
									Next 
									StrategicCounter = - 1
								End If
								k2 = 0
								' Up to 98 random group draws, half the time. A group is marked
								' strategic if its start strength is under the remaining budget
								' and its type is 5 or less. The budget then shrinks by that
								' strength. A group drawn twice is charged twice.
								r = Rnd() * 99
								If Rnd() < 0.5 Then
									Do While k2 < r
										k2 = k2 + 1
										tempNr = Int(Rnd() * (GroupCounter + 1))
										If corpsstartStrength(tempNr) < StrategicCounter And GroupType(tempNr) <= 5 Then
											CorpsStrategic(tempNr) = True
											StrategicCounter = StrategicCounter - corpsstartStrength(tempNr)
										End If
									Loop 
								End If
								
								' TempStrategyCounter still holds its last search value, so every
								' candidate is scored with the same progress value.
								Score = GetStrategyScore(TempSimpleList2, False, TempStrategyCounter / MaxSearch)
								
								' An improvement replaces the plan and saves the strategic flags.
								' Later passes then build on it.
								If Score > BestScore Then
									AddLog("GROUP " & GroupName(k) & " MOVE = " & Str(EndMove) & "/" & Str(AreaTarget1))
									AddLog(Str(TempStrategyCounter) & ") New Bestscore=" & Str(BestScore) & ", CurrentScore = " & Str(Score))
									BestStrategy = TempSimpleList2
									BestScore = Score
									For k2 = 0 To GroupCounter
										If CorpsStrategic(k2) = True Then
											AddLog("GROUP " & GroupName(k2) & " is STRATEGIC")
										End If
										TempCorpsStrategicBest(k2) = CorpsStrategic(k2)
									Next 
								End If
								' Progress is reported at the first option of every fifth group.
								If EndMove = 0 And k Mod 5 = 0 Then
									game.EditObj.AIProgressMax = GroupCounter
									game.EditObj.AIProgressNow = k
									If AreaGroupCount > 1 Then
										game.EditObj.TempAIString = "Systematical finetuning. Round " & Str(i)
									Else
										game.EditObj.TempAIString = "Systematical finetuning. Round " & Str(i)
									End If
								End If
								TempR = 1
							End If
						End If
						
					End If
					
				End If
			Loop 
			
		Next i
		
		' The strategic flags of the best scoring candidate are applied, not those of the last one
		' tried.
		For k = 0 To GroupCounter
			CorpsStrategic(k) = TempCorpsStrategicBest(k)
		Next 
		
		'Store in simplelist for later use
		tempSimpleList(AreaGroupRound) = New SimpleList
		For k = 0 To BestStrategy.Counter
			tempSimpleList(AreaGroupRound).Add(BestStrategy.Id(k), BestStrategy.Weight(k), BestStrategy.Data1(k), BestStrategy.Data2(k), BestStrategy.Data3(k), BestStrategy.Data4(k), BestStrategy.Data5(k), False)
		Next 
		
		BestStrategy = New SimpleList
		If Not IsNothing(tempSimpleList(AreaGroupRound)) Then
			For k = 0 To tempSimpleList(AreaGroupRound).Counter
				BestStrategy.Add(tempSimpleList(AreaGroupRound).Id(k), tempSimpleList(AreaGroupRound).Weight(k), tempSimpleList(AreaGroupRound).Data1(k), tempSimpleList(AreaGroupRound).Data2(k), tempSimpleList(AreaGroupRound).Data3(k), tempSimpleList(AreaGroupRound).Data4(k), tempSimpleList(AreaGroupRound).Data5(k), False)
			Next 
		End If
		
	End Sub
	
End Class
