''' <summary>
''' The scenario data layer: a blank scenario, save and load, list editing and scenario graphics.
''' </summary>
Public Class DataLayerTests
    <Fact>
    Public Sub NewBlankScenarioHasMapRegimeTypesAndRules()
        Dim game As GameClass = TestGame.Start()
        ' A 6 by 4 scenario starts with one map, one regime, landscape types up to index 1, one
        ' road type and one people; counters of -1 mark empty lists, so there are no units and the
        ' turn is unset.
        Dim data As New DataClass(6, 4)
        Assert.Equal(0, data.MapCounter)
        Assert.Equal(6, data.MapObj(0).MapWidth)
        Assert.Equal(4, data.MapObj(0).MapHeight)
        ' The hex grid is indexed up to the width and height themselves, so hex 6,4 exists on a
        ' map whose MapWidth is 6.
        Assert.NotNull(data.MapObj(0).HexObj(6, 4))
        Assert.Equal(0, data.MapObj(0).HexObj(0, 0).Regime)
        Assert.Equal(0, data.RegimeCounter)
        Assert.Equal(1, data.LandscapeTypeCounter)
        Assert.Equal(0, data.RoadTypeCounter)
        Assert.Equal(0, data.PeopleCounter)
        Assert.Equal(-1, data.UnitCounter)
        Assert.Equal(-1, data.Turn)
        ' The slot at index Slotcounter carries the name "Empty".
        Assert.Equal("Empty", data.GameSlotName(DataClass.Slotcounter))
        ' Rule values are filled in at creation, so at least one of these three is nonzero.
        Assert.True(data.RuleVar(316) <> 0 OrElse data.RuleVar(0) <> 0 OrElse data.RuleVar(1) <> 0)
    End Sub

    <Fact>
    Public Sub SaveAndLoadKeepsEveryPart()
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        ' Each kind of list below gets one named entry so that the round trip through the file
        ' covers every part.
        data.Designer = "Ann"
        data.Designer2 = "Bob"
        data.GameSlotNato(3) = 7
        data.RegimeObj(1).ResPts = 42
        data.AddLocType()
        data.LocTypeObj(0).Name = "Town"
        data.AddLoc(2, 2, 0)
        data.LocObj(0).Name = "Harbour"
        data.AddPeople()
        data.PeopleObj(1).Name = "Coastal"
        data.AddArea()
        data.AreaObj(0).Code = 5
        data.AddActionCard()
        data.ActionCardObj(0).Title = "Rally"
        data.RegimeObj(0).AddActionCard(0)
        data.AddResearch()
        data.ResearchObj(0).Name = "Radio"
        data.AddEvent()
        data.EventObj(0).Name = "Start"
        data.EventObj(0).CommandCounter = 0
        data.EventObj(0).CommandList(0) = New CommandClass(0)
        data.EventObj(0).CommandList(0).type = 3
        data.EventObj(0).CommandList(0).Data(1, 2) = "x"
        data.AddStringList()
        data.StringListObj(0).Data(0, 0) = "cell"
        Dim file As String = TestGame.TempFile("save.dc1")
        ' The file written here is the only link to the loaded copy; deserialize is shared and
        ' builds a new DataClass from it.
        data.serialize(file)

        Dim back As DataClass = DataClass.deserialize(file)
        Assert.Equal(1, back.RegimeCounter)
        Assert.Equal("Red", back.RegimeObj(1).Name)
        Assert.Equal(0, back.RegimeObj(0).RegimeRel(1))
        Assert.Equal(42, back.RegimeObj(1).ResPts)
        Assert.Equal("Ann", back.Designer)
        Assert.Equal("Bob", back.Designer2)
        Assert.Equal(7, back.GameSlotNato(3))
        Assert.Equal(1, back.UnitCounter)
        Assert.Equal(3, back.UnitObj(1).X)
        Assert.Equal(1, back.UnitObj(1).Regime)
        ' The quantity 10, red's unit at 3,2 and red's ownership of hex 5,5 all come from the
        ' TwoRegimes setup and must survive the load.
        Assert.Equal(10, back.SFObj(back.UnitObj(1).SFList(0)).Qty)
        Assert.Equal("Infantry", back.SFTypeObj(0).Name)
        Assert.Equal(20, back.SFTypeObj(0).AttackPower(0))
        ' UnitCounter is the highest index, so 0 plus 1 means exactly one unit stands on hex 3,2.
        Assert.Equal(1, back.MapObj(0).HexObj(3, 2).UnitCounter + 1)
        Assert.Equal(1, back.MapObj(0).HexObj(5, 5).Regime)
        Assert.Equal("Town", back.LocTypeObj(0).Name)
        Assert.Equal("Harbour", back.LocObj(0).Name)
        Assert.Equal("Coastal", back.PeopleObj(1).Name)
        Assert.Equal(5, back.AreaObj(0).Code)
        Assert.Equal("Rally", back.ActionCardObj(0).Title)
        Assert.Equal(0, back.RegimeObj(0).ActionCard(0))
        Assert.Equal("Radio", back.ResearchObj(0).Name)
        Assert.Equal("x", back.EventObj(0).CommandList(0).Data(1, 2))
        Assert.Equal("cell", back.StringListObj(0).Data(0, 0))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub RemovingRegimeAndTypesKeepsReferencesConsistent()
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        data.AddActionCard()
        data.AddActionCard()
        ' Regime 1 holds the cards [0, 1, 0], with card 0 listed twice.
        data.RegimeObj(1).AddActionCard(0)
        data.RegimeObj(1).AddActionCard(1)
        data.RegimeObj(1).AddActionCard(0)

        ' Removing card 0 drops both of its entries and renumbers card 1 to 0, so [0, 1, 0]
        ' becomes [0].
        data.RemoveActionCard(0)
        Assert.Equal(0, data.ActionCardCounter)
        Assert.Equal(0, data.RegimeObj(1).ActionCardCounter)
        Assert.Equal(0, data.RegimeObj(1).ActionCard(0))

        ' Removing blue shifts red down to index 0, takes blue's unit off hex 2,2 and renumbers
        ' red's unit to 0. Blue's hex 0,0 becomes -1 and red's hex 9,9 becomes 0.
        data.RemoveRegime(0)
        Assert.Equal(0, data.RegimeCounter)
        Assert.Equal("Red", data.RegimeObj(0).Name)
        Assert.Equal(0, data.UnitCounter)
        Assert.Equal(0, data.UnitObj(0).Regime)
        Assert.Equal(-1, data.MapObj(0).HexObj(2, 2).UnitCounter)
        Assert.Equal(0, data.MapObj(0).HexObj(3, 2).UnitList(0))
        Assert.Equal(-1, data.MapObj(0).HexObj(0, 0).Regime)
        Assert.Equal(0, data.MapObj(0).HexObj(9, 9).Regime)

        data.AddSFType()
        data.SFTypeObj(1).Name = "Tank"
        ' Removing a subformation type also removes its subformations, so the unit is left with an
        ' SFCount of -1.
        data.RemoveSFType(0)
        Assert.Equal("Tank", data.SFTypeObj(0).Name)
        Assert.Equal(-1, data.SFCounter)
        Assert.Equal(-1, data.UnitObj(0).SFCount)
    End Sub

    <Fact>
    Public Sub EventPicturesAndGraphicsLoadWithBlankPlaceholders()
        Dim game As GameClass = TestGame.TwoRegimes()
        Dim data As DataClass = game.Data
        ' Neither file exists, yet the picture still gets a bitmap with a nonzero width.
        data.AddEventPic("eventpics/missing1.png")
        data.AddEventPic("eventpics/missing2.png")
        data.AddActionCard()
        data.ActionCardObj(0).EventPicNr = 1
        Dim bmp As Bitmap = BitmapStore.GetBitmap(data.EventPicNr(0))
        Assert.NotNull(bmp)
        Assert.True(bmp.Width > 0)

        data.EventPicReplaceprite(0, "eventpics/other.png")
        Assert.Equal("eventpics/other.png", data.EventPicName(0))
        Assert.NotNull(BitmapStore.GetBitmap(data.EventPicNr(0)))

        ' Removing picture 0 moves missing2 down to index 0, and the card that pointed at picture
        ' 1 now points at 0.
        data.RemoveEventPic(0)
        Assert.Equal(0, data.EventPicCounter)
        Assert.Equal("eventpics/missing2.png", data.EventPicName(0))
        Assert.Equal(0, data.ActionCardObj(0).EventPicNr)

        ' Reloading the graphics with Nothing still leaves a bitmap in place for the missing file.
        data.LoadGraphics(Nothing)
        Assert.NotNull(BitmapStore.GetBitmap(data.EventPicNr(0)))
    End Sub
End Class
