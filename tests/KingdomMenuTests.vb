''' <summary>
''' Drives the kingdom screen's menu buttons and checks what the tech, craft, recruit and equipment
''' dialogs change in the world, economy and party state. Each test starts a new game, queues with
''' Play.Answer the callbacks that fill in and confirm the dialogs, and only then presses the menu
''' button, one press for each queued answer.
''' </summary>
Public Class KingdomMenuTests

    Private Shared Sub Menu(ByVal name As String)
        Play.Press(CType(Play.Field(Play.Kingdom(), name), GraphicalButton))
    End Sub

    ''' <summary>
    ''' Reads an item's Slot10 stat, which these tests use as its stock count.
    ''' </summary>
    Private Shared Function Stock(ByVal item As Integer) As Integer
        Return Globals.Party.GetItemStat(item, SessionRecord.SessionStatus.Slot10)
    End Function

    Private Shared Sub Tree(ByVal handler As String, ByVal tech As Integer, ByVal button As MouseButtons)
        Dim row, col As Integer
        ' row and col are used as GetTechCost leaves them; row 2 and column 1, for example, give
        ' the point (320, 116).
        Globals.World.GetTechCost(tech, row, col)
        Play.Run(Play.Field(Play.Window, "cTech"), handler, Nothing, New MouseEventArgs(button, 1, 120 + col * 200, 46 + row * 35, 0))
    End Sub

    <Fact>
    Public Sub TechTreeQueuesPrerequisitesCancelsAndGrantsBuildSlot()
        Play.NewGame()
        Menu("cmdTech")
        ' A left release on tech 14 also sets its prerequisite 13 to status 1; a right release
        ' then puts 14 back to 0 while 13 stays queued and reaches status 3 one turn later.
        Tree("Disp_MouseMove", 14, MouseButtons.None)
        Tree("Disp_MouseUp", 14, MouseButtons.Left)
        Assert.Equal(1, Globals.World.GetTechStatus(13))
        Tree("Disp_MouseUp", 14, MouseButtons.Right)
        Assert.Equal(0, Globals.World.GetTechStatus(14))
        Play.Press(CType(Play.Field(Play.Field(Play.Window, "cTech"), "cmdReturn"), GraphicalLabel))
        Play.NextTurn()
        Assert.Equal(3, Globals.World.GetTechStatus(13))
        Assert.Equal(2, Globals.Economy.BuildSlots)
        Assert.Contains("建設枠が増えました", CStr(Play.Field(Play.Kingdom(), "sThisTurn")))
    End Sub

    <Fact>
    Public Sub CraftStocksNextTurnAndEmergencyCraftStocksAtOnce()
        Play.NewGame()
        Globals.Party.UnlockItemsForRecipe(9)
        Globals.Economy.AddCraftSlots()
        Globals.Economy.AddResources(20)
        Globals.Economy.AddFunds(10)
        ' The two answers serve the two cmdItem presses in order: the first picks row 0 (item 1)
        ' and confirms, the second picks row 8 (item 9) and presses cForceCraft.
        Play.Answer(Sub(f)
                        Play.PickRow(CType(Play.Field(f, "cList"), GraphicalGrid), 0)
                        Play.Confirm(f)
                    End Sub)
        Play.Answer(Sub(f)
                        Play.PickRow(CType(Play.Field(f, "cList"), GraphicalGrid), 8)
                        Play.Press(CType(Play.Field(f, "cForceCraft"), GraphicalLabel))
                    End Sub)
        Menu("cmdItem")
        Menu("cmdItem")
        ' Items 1 (剣1) and 9 (腕1) cost 2 each.
        Assert.Equal(20 - 2 - 4 * 2, Globals.Economy.Resources)
        Assert.Equal(10 - 2, Globals.Economy.Funds)
        ' The forced craft is in stock at once, while item 1 reaches stock only after NextTurn.
        Assert.Equal(1, Stock(9))
        Assert.Equal(0, Stock(1))
        Play.NextTurn()
        Assert.Equal(1, Stock(1))
    End Sub

    <Fact>
    Public Sub RecruitHiresNamedUnitForFundsAndPopulation()
        Play.NewGame()
        Globals.Economy.IncrementPopulation()
        Globals.Economy.AddFunds(10)
        Play.Answer(Sub(f)
                        Play.PickRow(CType(Play.Field(f, "cList"), GraphicalGrid), 0)
                        ' The new game already holds adventurer 1, so the hire is stored as
                        ' adventurer 2.
                        CType(Play.Field(f, "cUnitName"), TextBox).Text = "Aoi"
                        Play.Confirm(f)
                    End Sub)
        Menu("cmdUnit")
        Assert.Equal("Aoi", Globals.Party.GetAdventurerName(2))
        Assert.Equal(0, Globals.Economy.Funds)
        Assert.Equal(1, Globals.Economy.Population)
    End Sub

    <Fact>
    Public Sub OrganizeEquipsFromStockAndUnequipsBack()
        Play.NewGame()
        Globals.Party.StockItem(1)
        Dim unit As Unit = Globals.Party.GetAdventurer(1)
        Dim before As Integer = unit.GetTotalAttack()
        Dim equipped, stockEquipped As Integer
        Play.Answer(Sub(f)
                        Play.PickRow(CType(Play.Field(f, "cUnits"), GraphicalGrid), 0)
                        Play.Press(CType(Play.Field(f, "cSlotButtons"), GraphicalLabel())(0))
                        Play.PickRow(CType(Play.Field(f, "cItems"), GraphicalGrid), 0)
                        ' Attack and stock are read inside the dialog, between equipping and
                        ' unequipping, because once it closes only the restored values of stock 1
                        ' and the old attack remain.
                        equipped = unit.GetTotalAttack()
                        stockEquipped = Stock(1)
                        Play.Press(CType(Play.Field(f, "cUnequip"), GraphicalLabel))
                        Play.Confirm(f)
                    End Sub)
        Menu("cmdOrganize")
        Assert.Equal(0, stockEquipped)
        Assert.Equal(before + 2, equipped)
        Assert.Equal(1, Stock(1))
        Assert.Equal(before, unit.GetTotalAttack())
    End Sub

End Class
