''' <summary>
''' The older computer opponent (GameClass.AIObj, used when Data.UseAI = 0): its temporary plans
''' and the production choice that events ask it for.
''' </summary>
Public Class AIClass
    Private game As GameClass

    ''' <summary>Plans of the running AI turn, 0 to TPlanCount (-1 = none); a slot may be Nothing.</summary>
    Public TPlanObj() As AIPlanClass
    Public TPlanCount As Integer = -1

    Public Sub New(ByRef tgame As GameClass)
        game = tgame
        ReDim TPlanObj(0)
    End Sub

    ''' <summary>
    ''' Ends the AI turn: the plans are dropped, the units let go of them, and the temporary AI
    ''' marks on units and the edit target are cleared.
    ''' </summary>
    Public Sub CloseAI()
        Dim i As Integer
        For i = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i).AIPlanRef = Nothing
            game.Data.UnitObj(i).TempUnitSelectable = False
        Next
        TPlanCount = -1
        ReDim TPlanObj(0)
        game.EditObj.TargetX = -1
        game.EditObj.TargetY = -1
    End Sub

    ''' <summary>
    ''' Picks the item type (one that makes a sub-formation type) that location loc can produce now
    ''' for the regime of unit unr and that best suits the unit's AI group aigroup (-1 = any):
    ''' the type's AIRoleScore for the group times its PowerPts per production cost, doubled when
    ''' the unit already holds that sub-formation type. prodpts is the location's production share
    ''' as its callers give it, ProdPercent (0 to 100) times MaxProd; with prodpts above 0 and
    ''' limitturns True, items that need more than maxturns turns of that production are left out.
    ''' Returns -1 when nothing fits.
    ''' </summary>
    Public Function FindBestSuitedItemType(ByVal unr As Integer, ByVal aigroup As Integer, ByVal prodpts As Single, ByVal loc As Integer, ByVal limitturns As Boolean, ByVal maxturns As Integer) As Integer
        Dim it, sft, i, reg, best As Integer
        Dim score, bestscore, cost As Single
        reg = game.Data.UnitObj(unr).Regime
        best = -1
        bestscore = 0
        For it = 0 To game.Data.ItemTypeCounter
            sft = game.Data.ItemTypeObj(it).IsSFType
            If sft > -1 Then
                If game.HandyFunctionsObj.CanProduceItem(loc, reg, it, -1, False, True).result Then
                    cost = game.Data.ItemTypeObj(it).ProdWeight
                    If cost < 1 Then cost = 1
                    If limitturns And prodpts > 0 AndAlso cost * 100 / prodpts > maxturns Then Continue For
                    If aigroup > -1 Then
                        score = game.Data.SFTypeObj(sft).AIRoleScore(aigroup) / 100
                    Else
                        score = 1
                    End If
                    score = score * game.Data.SFTypeObj(sft).PowerPts / cost
                    For i = 0 To game.Data.UnitObj(unr).SFCount
                        If game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).Type = sft Then
                            score = score * 2
                            Exit For
                        End If
                    Next
                    If score > bestscore Then
                        bestscore = score
                        best = it
                    End If
                End If
            End If
        Next
        Return best
    End Function
End Class
