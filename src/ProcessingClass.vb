Imports System.Math
Imports VB = Microsoft.VisualBasic
Partial Public Class ProcessingClass
    ''' <summary>
    ''' Shared game state that every method here reads and changes; it is set once by the
    ''' constructor.
    ''' </summary>
    Private game As GameClass
    Private plogcounter As Integer
    Private plog(0) As String
    Public Sub New(ByVal tgame As GameClass)
        game = tgame
        ' A counter of -1 means no entries are held yet in the one-slot plog array.
        plogcounter = -1

    End Sub
    ''' <summary>
    ''' Builds a new model for the current-turn regime from base type sftypenr. It draws an unused
    ''' name, clones the type and its item type, runs the new-model event and then any research
    ''' improve events, sets the model fields, and charges the parent's TempNewCost.
    ''' </summary>
    Public Sub MakeNewSFTypeModel(ByVal sftypenr As Integer)
        Dim regnr As Integer
        Dim i As Integer
        Dim c1 As Integer
        Dim stringlist As Integer = game.Data.SFTypeObj(sftypenr).ModelNameList
        ' ModelNameList holds an ID, which is turned into a list index here. If no list is found
        ' the sub exits before anything is added or charged.
        stringlist = game.HandyFunctionsObj.GetStringListByID(stringlist)
        If stringlist = -1 Then Exit Sub
        Dim foundfreename As Integer = 0
        Dim completelylost As Integer = 0
        Dim curtext As String
        Dim temploop As Integer = 0
        Dim sftypelistnr As Integer
        ' Draws random names until one is found that no SFType already uses as ModelName, giving
        ' up after 999 draws.
        While foundfreename = 0 And temploop < 999
            sftypelistnr = GetRandomFromStringList(stringlist)
            If sftypelistnr = -1 Then Exit Sub
            temploop = temploop + 1
            ' Column 1 of each string-list row holds the name; column 0 holds the weight used by
            ' GetRandomFromStringList.
            curtext = game.Data.StringListObj(stringlist).Data(sftypelistnr, 1)
            Dim tt As Integer = -1
            For i = 0 To game.Data.SFTypeCounter
                If game.Data.SFTypeObj(i).ModelName = curtext Then
                    tt = i
                    Exit For
                End If
            Next
            If tt = -1 Then foundfreename = 1
        End While

        ' AddSFType raises SFTypeCounter, and the new last slot is then replaced by a clone of the
        ' source type. From here on, SFTypeCounter indexes the new model and sftypenr indexes its
        ' parent.
        game.Data.AddSFType()
        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(sftypenr).Clone
        '...check whether there is an item type to make
        Dim totemp As Integer
        Dim curitemtype As Integer = -1
        ' A type linked to an item type gets its own cloned item type. That clone is tied to the
        ' current regime through RegimeSpecific and back to the new model through IsSFType, and
        ' the model is re-pointed to it.
        If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType > -1 Then
            totemp = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType
            game.Data.AddItemType()
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter) = game.Data.ItemTypeObj(totemp).Clone
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).RegimeSpecific = game.Data.Turn
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).IsSFType = game.Data.SFTypeCounter
            game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType = game.Data.ItemTypeCounter
            curitemtype = game.Data.ItemTypeCounter
        End If
        '...check whether there if an initial event that has to be run
        Dim sftypenr1 As Integer
        Dim damlevel As Integer
        Dim damtype As Integer
        sftypenr1 = game.Data.SFTypeCounter
        ' The new-model event is told the parent's TempNewLevels with damtype 1. The improve
        ' events below get 0 and 0.
        damlevel = game.Data.SFTypeObj(sftypenr).TempNewLevels
        damtype = 1
        ' Events run on the new entry before the name and model fields are set below, so those
        ' later assignments win over anything the event writes to the same fields.
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(sftypenr).ModelNewEvent, -1, -1, -1, -1, sftypenr1, damlevel, damtype, curitemtype)

        '...check whether any research items effect it... which ones do we look at?
        'for the time being I guess lets work through each and check whether the event is not -1 and whether its field is true
        sftypenr1 = game.Data.SFTypeCounter
        damlevel = 0
        damtype = 0
        For c1 = 0 To game.Data.ResearchCounter
            ' A research field fires its improve event only when its ModelLastState flag on the
            ' new entry is still 0 and its event number is above 0. Setting the flag to 1
            ' afterwards stops the same research from being applied again to this model.
            If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(c1) = 0 And game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(c1) > 0 Then
                ' Only research the current-turn regime has completed (ResField True) applies.
                If game.Data.RegimeObj(game.Data.Turn).ResField(c1) = True Then
                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(c1), -1, -1, -1, -1, sftypenr1, damlevel, damtype, curitemtype)
                    game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(c1) = 1
                End If
            End If
        Next

        '...now do things that every improve sftype should do, re initialise variables
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelName = curtext
        game.Data.SFTypeObj(game.Data.SFTypeCounter).Name = curtext
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelIsBase = False
        ' ModelBaseModel links the new model back to the type it was made from.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelBaseModel = sftypenr
        ' A fresh model starts at mark 1 and version 1. Improvements raise the version and
        ' upgrades raise the mark.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLevel = game.Data.SFTypeObj(sftypenr).TempNewLevels
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelMark = 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelVersion = 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelRegime = game.Data.Turn
        ' Each new model gets a new family ID. Improvements and upgrades copy their parent's
        ' ModelID, so the whole family can be found and renamed together.
        game.Data.SFModelIDCounter += 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID = game.Data.SFModelIDCounter
        If curitemtype > -1 Then game.Data.ItemTypeObj(curitemtype).Name = curtext

        ' Sprites are loaded last, after the events may have changed the type.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()
        ' ModelCostType -1 charges research points. Any other value is an index into RegimeSlot
        ' for the current-turn regime.
        If game.Data.SFTypeObj(sftypenr).ModelCostType = -1 Then
            game.Data.RegimeObj(game.Data.Turn).ResPts -= game.Data.SFTypeObj(sftypenr).TempNewCost
        Else
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) -= game.Data.SFTypeObj(sftypenr).TempNewCost
        End If
    End Sub
    ''' <summary>
    ''' Runs at game start, after types are loaded. Each type flagged ModelInitialForAll gets one
    ''' model per regime, numbered 0 to RegimeCounter.
    ''' </summary>
    Public Sub MakeInitialModels()
        '...this needs to be here because it should be used once on game-start after sftypes are loaded
        Dim c1 As Integer
        Dim c2 As Integer
        ' VB evaluates the For bound once, so the models added inside this loop are not visited by
        ' it.
        For c1 = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(c1).ModelInitialForAll = True Then
                For c2 = 0 To game.Data.RegimeCounter
                    MakeInitialSFTypeModel(c1, c2)
                Next
                ' After its copies are made, the template is marked with ModelRegime -2 so it no
                ' longer belongs to a single regime.
                game.Data.SFTypeObj(c1).ModelRegime = -2
            End If
        Next
    End Sub
    ''' <summary>
    ''' Makes a starting model of template sftypenr for regime regnr. It applies that regime's
    ''' completed research and moves that regime's non-predefined units from the template onto the
    ''' new model.
    ''' </summary>
    Public Sub MakeInitialSFTypeModel(ByVal sftypenr As Integer, ByVal regnr As Integer)

        Dim c1 As Integer
        Dim c2 As Integer
        Dim cursf As Integer
        Dim totemp As Integer
        game.Data.AddSFType()
        ' As in MakeNewSFTypeModel, the new last slot holds a clone of the template. Its item type
        ' is bound to regnr rather than to the current turn.
        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(sftypenr).Clone
        '...check whether there is an itemtype to make
        Dim curitemtype As Integer = -1
        If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType > -1 Then
            totemp = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType
            game.Data.AddItemType()
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter) = game.Data.ItemTypeObj(totemp).Clone
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).RegimeSpecific = regnr
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).IsSFType = game.Data.SFTypeCounter
            game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType = game.Data.ItemTypeCounter
            curitemtype = game.Data.ItemTypeCounter
        End If
        '...see if there is anything like an new event that has to be run
        Dim sftypenr1 As Integer
        Dim damlevel As Integer
        Dim damtype As Integer
        ' The initial event is optional, and -1 skips it.
        If game.Data.SFTypeObj(sftypenr).ModelInitialEvent > -1 Then
            sftypenr1 = game.Data.SFTypeCounter
            damlevel = 0
            damtype = 0
            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(sftypenr).ModelInitialEvent, -1, -1, -1, -1, sftypenr1, damlevel, damtype, curitemtype)
        End If
        '...check whether any research impacts these
        sftypenr1 = game.Data.SFTypeCounter
        damlevel = 0
        damtype = 0
        For c1 = 0 To game.Data.ResearchCounter
            If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(c1) = 0 And game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(c1) > 0 Then
                ' Research is checked against regnr, not against the regime whose turn it is.
                If game.Data.RegimeObj(regnr).ResField(c1) = True Then
                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(c1), -1, -1, -1, -1, sftypenr1, damlevel, damtype, curitemtype)
                    game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(c1) = 1
                End If
            End If
        Next

        ' The regime and sprites are set after the events have run.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelRegime = regnr
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelIsBase = False
        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()
        ' Every subformation of a unit with PreDef -1 owned by regnr switches from the template
        ' type to the new model. Units of other regimes keep the template type until their own
        ' call.
        For c1 = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(c1).PreDef = -1 And game.Data.UnitObj(c1).Regime = regnr Then
                ' The loop runs from 0 to SFCount inclusive.
                For c2 = 0 To game.Data.UnitObj(c1).SFCount
                    cursf = game.Data.UnitObj(c1).SFList(c2)
                    totemp = game.Data.SFObj(cursf).Type
                    If totemp = sftypenr Then
                        game.Data.SFObj(cursf).Type = game.Data.SFTypeCounter
                    End If
                Next
            End If
        Next

    End Sub
    ''' <summary>
    ''' Creates the next version of model sftypenr under the same name and family ID. It applies
    ''' newly completed research, records an upgrade path and cost on the parent, renames every
    ''' family member of the same mark, and charges TempImproveCost.
    ''' </summary>
    Public Sub MakeSFTypeModelImprovement(ByVal sftypenr As Integer)
        Dim c1 As Integer
        Dim c2 As Integer
        Dim curname As String
        ' The family name is taken from the parent before cloning and later becomes the base of
        ' every renamed member.
        curname = game.Data.SFTypeObj(sftypenr).ModelName
        game.Data.AddSFType()
        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(sftypenr).Clone
        '...check whether there is an itemtype to make
        Dim stempname As String
        Dim totemp As Integer
        Dim curitemtype As Integer = -1
        If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType > -1 Then
            totemp = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType
            game.Data.AddItemType()
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter) = game.Data.ItemTypeObj(totemp).Clone
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).RegimeSpecific = game.Data.Turn
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).IsSFType = game.Data.SFTypeCounter
            ' The new item type records the parent's item type in Blocks.
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).Blocks = game.Data.SFTypeObj(sftypenr).ModelItemType
            game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType = game.Data.ItemTypeCounter
            curitemtype = game.Data.ItemTypeCounter
        End If
        '...check whether any research items effect it... which ones do we look at?
        'for the time being I guess lets work through each and check whether the event is not -1 and whether its field is true
        Dim sftypenr1 As Integer
        Dim damlevel As Integer
        Dim damtype As Integer
        sftypenr1 = game.Data.SFTypeCounter
        damlevel = 0
        damtype = 0
        ' Adds up UpgradeCost for each research applied below. Once any of them has UpgradeCost
        ' -1, the total stays -1 for good.
        Dim unknowncost As Integer = 0
        For c1 = 0 To game.Data.ResearchCounter
            If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(c1) = 0 And game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(c1) > 0 Then
                If game.Data.RegimeObj(game.Data.Turn).ResField(c1) = True Then
                    If game.Data.ResearchObj(c1).UpgradeCost = -1 Then
                        unknowncost = -1
                    Else
                        If unknowncost > -1 Then unknowncost += game.Data.ResearchObj(c1).UpgradeCost
                    End If
                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(c1), -1, -1, -1, -1, sftypenr1, damlevel, damtype, curitemtype)
                    game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(c1) = 1
                End If
            End If
        Next

        ' With a known total, the parent points to the new model and its upgrade cost is scaled by
        ' ModelSFTypeUpgrade. For example, costs of 10 and 15 with a factor of 0.5 give
        ' CInt(12.5), which is 12 because CInt rounds halves to even. An unknown total clears the
        ' path and sets the cost to 0.
        If unknowncost > -1 Then
            game.Data.SFTypeObj(sftypenr).UpgradeToo = game.Data.SFTypeCounter
            game.Data.SFTypeObj(sftypenr).UpgradeCost = CInt(unknowncost * game.Data.SFTypeObj(sftypenr).ModelSFTypeUpgrade)
        Else
            game.Data.SFTypeObj(sftypenr).UpgradeToo = -1
            game.Data.SFTypeObj(sftypenr).UpgradeCost = 0
        End If


        '...now do things that every improve sftype should do
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelName = curname
        ' These are set after the research events, so the events cannot change the name or the
        ' version.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).Name = curname
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelIsBase = False
        ' The version goes up by one and the mark stays the same.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelVersion = game.Data.SFTypeObj(sftypenr).ModelVersion + 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelRegime = game.Data.Turn
        ' Keeping the parent's ModelID puts the new model in the same family for the renaming
        ' passes below.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID = game.Data.SFTypeObj(sftypenr).ModelID
        If curitemtype > -1 Then game.Data.ItemTypeObj(curitemtype).Name = curname
        '...need to loop through all related models and adjust there names
        Dim lastversion As Integer = 1
        ' Finds the highest ModelMark in the family, starting from 1.
        For c1 = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(c1).ModelID = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID Then
                If game.Data.SFTypeObj(c1).ModelMark > lastversion Then lastversion = game.Data.SFTypeObj(c1).ModelMark
            End If
        Next
        ' Renames only family members that share the new model's mark, and each linked item type
        ' gets the same name.
        For c1 = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(c1).ModelID = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID Then
                If game.Data.SFTypeObj(c1).ModelMark = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelMark Then
                    'found one that has to be corrected

                    If lastversion > 1 Then
                        ' When a mark above 1 exists, the suffix is the Roman numeral of the mark
                        ' followed by a lowercase letter for the version.
                        stempname = game.HandyFunctionsObj.GetRomanNumerical(game.Data.SFTypeObj(c1).ModelMark)
                        stempname += VB.LCase(game.HandyFunctionsObj.GetAlphabetLetter(game.Data.SFTypeObj(c1).ModelVersion))
                    Else
                        ' When every mark in the family is 1, the suffix is just an uppercase
                        ' letter for the version.
                        stempname = ""
                        stempname += VB.UCase(game.HandyFunctionsObj.GetAlphabetLetter(game.Data.SFTypeObj(c1).ModelVersion))
                    End If
                    ' The result is the family name, a space, and the suffix.
                    game.Data.SFTypeObj(c1).Name = curname + " " + stempname
                    If game.Data.SFTypeObj(c1).ModelItemType > -1 Then
                        game.Data.ItemTypeObj(game.Data.SFTypeObj(c1).ModelItemType).Name = game.Data.SFTypeObj(c1).Name
                    End If
                End If
            End If
        Next

        ' As with new models, ModelCostType -1 takes research points and any other value takes
        ' that RegimeSlot. The amount is the parent's TempImproveCost.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()
        If game.Data.SFTypeObj(sftypenr).ModelCostType = -1 Then
            game.Data.RegimeObj(game.Data.Turn).ResPts -= game.Data.SFTypeObj(sftypenr).TempImproveCost
        Else
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) -= game.Data.SFTypeObj(sftypenr).TempImproveCost
        End If

    End Sub
    ''' <summary>
    ''' Creates the next mark of model sftypenr at version 1. It runs the new-model event with the
    ''' upgrade levels, applies newly completed research, renames the whole family and charges
    ''' TempUpgradeCost.
    ''' </summary>
    Public Sub MakeSFTypeModelUpgrade(ByVal sftypenr As Integer)
        Dim c1 As Integer
        Dim c2 As Integer
        Dim curname As String
        ' The family name is taken from the parent before cloning.
        curname = game.Data.SFTypeObj(sftypenr).ModelName
        game.Data.AddSFType()
        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(sftypenr).Clone
        '...check whether there is an itemtype to make
        Dim stempname As String
        Dim totemp As Integer
        Dim curitemtype As Integer = -1
        If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType > -1 Then
            totemp = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType
            game.Data.AddItemType()
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter) = game.Data.ItemTypeObj(totemp).Clone
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).RegimeSpecific = game.Data.Turn
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).IsSFType = game.Data.SFTypeCounter
            ' As in an improvement, the new item type blocks the parent's item type.
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).Blocks = game.Data.SFTypeObj(sftypenr).ModelItemType
            game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType = game.Data.ItemTypeCounter
            curitemtype = game.Data.ItemTypeCounter
        End If
        '...see if there is anything like an new event that has to be run
        Dim sftypenr1 As Integer
        Dim damlevel As Integer
        Dim damtype As Integer
        sftypenr1 = game.Data.SFTypeCounter
        ' The event is told the parent's TempUpgradeLevels with damtype 0, and the same amount is
        ' added to ModelLevel below.
        damlevel = game.Data.SFTypeObj(sftypenr).TempUpgradeLevels 'sftypes have to be redone... the sftypes gets done first and the change comes later
        damtype = 0
        ' The new-model event runs on the new entry before its name, mark and version are set.
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(sftypenr).ModelNewEvent, -1, -1, -1, -1, sftypenr1, damlevel, damtype, curitemtype)
        '...check whether any research impacts these
        sftypenr1 = game.Data.SFTypeCounter
        damlevel = 0
        damtype = 0
        For c1 = 0 To game.Data.ResearchCounter
            If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(c1) = 0 And game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(c1) > 0 Then
                If game.Data.RegimeObj(game.Data.Turn).ResField(c1) = True Then
                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(c1), -1, -1, -1, -1, sftypenr1, damlevel, damtype, curitemtype)
                    game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(c1) = 1
                End If
            End If
        Next
        '...now do things that every improve sftype should do
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelName = curname
        game.Data.SFTypeObj(game.Data.SFTypeCounter).Name = curname
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelIsBase = False
        ' The level is added to the cloned level rather than replacing it.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLevel += game.Data.SFTypeObj(sftypenr).TempUpgradeLevels
        ' The mark is the parent's mark plus one, and the version resets to 1.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelMark = game.Data.SFTypeObj(sftypenr).ModelMark + 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelVersion = 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelRegime = game.Data.Turn
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID = game.Data.SFTypeObj(sftypenr).ModelID
        If curitemtype > -1 Then game.Data.ItemTypeObj(curitemtype).Name = curname
        '...if more than one version exists, find the latest version and fix the name
        Dim lastversion As Integer = 1
        ' Finds the highest ModelVersion in the family, starting from 1.
        For c1 = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(c1).ModelID = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID Then
                If game.Data.SFTypeObj(c1).ModelVersion > lastversion Then lastversion = game.Data.SFTypeObj(c1).ModelVersion
            End If
        Next
        ' Every family member is renamed, whatever its mark. The name is the family name, a space
        ' and the Roman numeral of its mark, and a lowercase version letter is added only if some
        ' member has a version above 1.
        For c1 = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(c1).ModelID = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID Then
                'found one that has to be corrected
                stempname = game.HandyFunctionsObj.GetRomanNumerical(game.Data.SFTypeObj(c1).ModelMark)
                game.Data.SFTypeObj(c1).Name = curname + " " + stempname
                ' For example, if the family holds only versions of 1, every name ends with just
                ' its numeral. A single member at version 2 adds a letter to every member's name.
                If lastversion > 1 Then game.Data.SFTypeObj(c1).Name += VB.LCase(game.HandyFunctionsObj.GetAlphabetLetter(game.Data.SFTypeObj(c1).ModelVersion))
                If game.Data.SFTypeObj(c1).ModelItemType > -1 Then game.Data.ItemTypeObj(game.Data.SFTypeObj(c1).ModelItemType).Name = game.Data.SFTypeObj(c1).Name
            End If
        Next
        ' Loads sprites and then charges TempUpgradeCost, using the same research-point or
        ' RegimeSlot rule as above.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()
        If game.Data.SFTypeObj(sftypenr).ModelCostType = -1 Then
            game.Data.RegimeObj(game.Data.Turn).ResPts -= game.Data.SFTypeObj(sftypenr).TempUpgradeCost
        Else
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) -= game.Data.SFTypeObj(sftypenr).TempUpgradeCost
        End If

    End Sub
    ''' <summary>
    ''' Undoes SetUberOn by giving every hex and unit that has a TempOwner of -1 or more its regime
    ''' back. TempOwner is left as it is, and the next SetUberOn resets it.
    ''' </summary>
    Public Sub SetUberOff()
        Dim c1 As Integer
        Dim c2 As Integer
        Dim c3 As Integer
        Dim regnr As Integer
        ' Map loops run from 0 to MapWidth and from 0 to MapHeight inclusive, matching SetUberOn.
        For c1 = 0 To game.Data.MapCounter
            For c2 = 0 To game.Data.MapObj(c1).MapWidth
                For c3 = 0 To game.Data.MapObj(c1).MapHeight
                    If game.Data.MapObj(c1).HexObj(c2, c3).TempOwner > -1 Then
                        game.Data.MapObj(c1).HexObj(c2, c3).Regime = game.Data.MapObj(c1).HexObj(c2, c3).TempOwner
                    End If
                Next
            Next
        Next
        ' Units are restored the same way as hexes.
        For c1 = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(c1).TempOwner > -1 Then
                game.Data.UnitObj(c1).Regime = game.Data.UnitObj(c1).TempOwner
            End If
        Next
    End Sub
    ''' <summary>
    ''' Gives the current-turn regime control of the hexes and units of every regime whose
    ''' UberRegime equals the turn. The true owner is kept in TempOwner so that SetUberOff can
    ''' restore it.
    ''' </summary>
    Public Sub SetUberOn()
        Dim c1 As Integer
        Dim c2 As Integer
        Dim c3 As Integer
        Dim regnr As Integer
        For c1 = 0 To game.Data.MapCounter
            For c2 = 0 To game.Data.MapObj(c1).MapWidth
                For c3 = 0 To game.Data.MapObj(c1).MapHeight
                    ' TempOwner is cleared on every hex first, so that a later SetUberOff touches
                    ' only hexes changed in this pass.
                    game.Data.MapObj(c1).HexObj(c2, c3).TempOwner = -1
                    regnr = game.Data.MapObj(c1).HexObj(c2, c3).Regime
                    If regnr > -1 Then
                        ' The hex switches only when its owner's overlord is the regime whose turn
                        ' it is. Hexes with no owner (-1) are skipped.
                        If game.Data.RegimeObj(regnr).UberRegime = game.Data.Turn Then
                            game.Data.MapObj(c1).HexObj(c2, c3).TempOwner = game.Data.MapObj(c1).HexObj(c2, c3).Regime
                            game.Data.MapObj(c1).HexObj(c2, c3).Regime = game.Data.RegimeObj(regnr).UberRegime
                        End If
                    End If
                Next
            Next
        Next
        ' Units follow the same rule as hexes, with TempOwner reset first and filled in only for
        ' the units that switch.
        For c1 = 0 To game.Data.UnitCounter
            regnr = game.Data.UnitObj(c1).Regime
            game.Data.UnitObj(c1).TempOwner = -1
            If regnr > -1 Then
                If game.Data.RegimeObj(regnr).UberRegime = game.Data.Turn And game.Data.RegimeObj(regnr).UberRegime > -1 Then
                    game.Data.UnitObj(c1).TempOwner = regnr
                    game.Data.UnitObj(c1).Regime = game.Data.RegimeObj(regnr).UberRegime
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Picks a row index from string list nr, with each row weighted by the number in column 0. It
    ''' returns -1 when the weights add up to less than 1.
    ''' </summary>
    Public Function GetRandomFromStringList(ByVal nr As Integer) As Integer
        'first need to work out the total probability
        Dim tp As Integer
        Dim c1 As Integer
        Dim randomnr As Integer
        Dim rs As Integer
        ' The loop runs from 0 to Length inclusive, and Val turns text that is not a number into
        ' 0.
        For c1 = 0 To game.Data.StringListObj(nr).Length
            tp += VB.Val(game.Data.StringListObj(nr).Data(c1, 0))
        Next
        If tp < 1 Then Return -1
        ' Rnd falls in [0, 1), so randomnr is a whole number from 1 to tp inclusive.
        randomnr = VB.Int(Rnd() * tp) + 1
        'Now have a value, now find the value** (the one we want is the one lower)
        tp = 0
        rs = -1
        ' Returns the first row whose running total reaches randomnr. For weights 3, 0 and 2 the
        ' total is 5, so draws 1 to 3 return row 0 and draws 4 to 5 return row 2, while the
        ' zero-weight row 1 is never returned.
        For c1 = 0 To game.Data.StringListObj(nr).Length
            tp += VB.Val(game.Data.StringListObj(nr).Data(c1, 0))
            If randomnr <= tp Then
                Return c1
            End If
        Next
        ' This is reached only if no running total reaches the draw.
        Return -1
    End Function
End Class
