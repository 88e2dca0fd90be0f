''' <summary>
''' Plays turns of a new game and checks what turn end and map clicks change: upkeep that cannot be
''' paid, an exploration that reveals a linked area, a one-sided fight, a farm's build, completion
''' and demolition, and which tiles offer which building. Dialogs are answered by callbacks queued
''' with Play.Answer before the click that opens them.
''' </summary>
Public Class KingdomTurnTests

    <Fact>
    Public Sub UnpayableUpkeepReturnsToTitle()
        Play.NewGame()
        For i As Integer = 1 To 4
            ' Each of the four extra adventurers gets the next free id; the title picture stays
            ' disabled during play and after NextTurn must be enabled at child index 0, the front
            ' of the window's z-order.
            Dim u As Unit = Globals.Party.CreateAdventurerFromRecipe(1)
            u.Id = Globals.Party.NextFreeAdventurerId()
            Globals.Party.AddAdventurer(u)
        Next
        Dim title As PictureBox = CType(Play.Field(Play.Field(Play.Window, "cTitle"), "titlePicture"), PictureBox)
        Assert.False(title.Enabled)
        Play.NextTurn()
        Assert.True(title.Enabled)
        Assert.Equal(0, Play.Window.Controls.GetChildIndex(title))
    End Sub

    <Fact>
    Public Sub ExploringAnEdgeCellFindsTheLinkedArea()
        Play.NewGame()
        Dim cell As StatusRecord = Nothing
        ' Takes an area 1 cell whose Timer is above 0 and later uses Timer as the linked area's
        ' id; the shipped data must hold such a cell, or cell stays Nothing.
        For Each s As StatusRecord In CType(Play.Field(Globals.World, "blockImproveList"), Collection)
            If s.BlockId = 1 AndAlso s.Timer > 0 Then cell = s
        Next
        cell.Delay = 1
        Globals.Party.GetAdventurer(1).Luck = 50
        Play.Answer(Sub(f)
                        Play.PickRow(CType(Play.Field(f, "cList"), GraphicalGrid), 0)
                        Play.Press(CType(Play.Field(f, "cRetreat3"), GraphicalButton))
                        Play.Confirm(f)
                    End Sub)
        ' Dispatching raises Delay from 1 to 2; the loop ends turns only while Delay is still 2,
        ' at most 10 of them, and expects it to reach 3.
        Play.ClickCell(cell.BlockX, cell.BlockY)
        Assert.Equal(2, cell.Delay)
        Assert.Equal(3, Globals.Party.GetAdventurerTier(1))
        For turn As Integer = 1 To 10
            If cell.Delay = 2 Then Play.NextTurn()
        Next
        Assert.Equal(3, cell.Delay)
        Assert.True(Globals.World.IsTileRevealed(cell.Timer))
        For Each m As MapEntry In CType(Play.Field(Play.Field(Play.Kingdom(), "cMap"), "ListLookedMap"), Collection)
            If m.Id = cell.Timer Then Assert.True(m.IsShown)
        Next
    End Sub

    <Fact>
    Public Sub StrongUnitBeatsWeakMonster()
        Play.Start()
        Dim ally As Unit = Globals.Party.CreateAdventurerFromRecipe(10)
        ally.Attack = 200
        ally.Accuracy = 1000
        Dim enemy As Unit = Globals.Party.CreateMonster(1)
        ' The fight is decided by the time the constructor returns, as morale is checked straight
        ' after it.
        Dim fight As New Combat(Point.Empty, ally, enemy, 1)
        Assert.Equal(0, enemy.GetMorale())
        Assert.True(ally.GetMorale() > 0)
        ' The left gauge stands under the monster, the right one under the unit.
        Dim shown As BattleForm = CType(Play.Field(fight, "mForm"), BattleForm)
        Assert.Equal(enemy.GetMorale(), CInt(Play.Field(shown, "mUnitHp")))
        Assert.Equal(ally.GetMorale(), CInt(Play.Field(shown, "mMonsterHp")))
        fight.CloseDisplay()
    End Sub

    <Fact>
    Public Sub FarmIsBuiltCompletedAndDemolished()
        Play.NewGame()
        Dim p As WorldState = Globals.World
        Dim found As Integer, back As Boolean
        p.MarkCellAssigned(1, 2, 4, 1)
        ' Progress 1000 moves the assigned cell on so that, after UnlockBuilding(1), the dialog
        ' offers the farm; from 10 resources 7 remain, so the build takes 3.
        p.AdvanceCellProgress(1, 1000, False, 1, found, back)
        p.UnlockBuilding(1)
        Globals.Economy.AddResources(10)
        Play.Answer(Sub(f)
                        Play.PickRow(CType(Play.Field(f, "cList"), GraphicalGrid), 0)
                        Play.Confirm(f)
                    End Sub)
        Play.ClickCell(2, 4)
        Assert.Equal(4, p.GetCellBonus(1, 2, 4, StatusRecord.StatusField.Delay))
        Assert.Equal(7, Globals.Economy.Resources)
        Dim before, after, none As Integer
        p.AddCellYields(before, none, none)
        Dim map As Bitmap = CType(Play.Field(Play.Kingdom(), "areaBitmaps"), Bitmap())(1)
        ' Copies the 80 by 80 block at (240, 80) before the turn; index i maps to (240 + i Mod 80,
        ' 80 + i \ 80), so i 81 is (241, 81), and one changed pixel out of 6400 is enough.
        Dim shown As Bitmap = map.Clone(New Rectangle(240, 80, 80, 80), map.PixelFormat)
        Play.NextTurn()
        Assert.True(Enumerable.Range(0, 6400).Any(Function(i) map.GetPixel(240 + i Mod 80, 80 + i \ 80) <> shown.GetPixel(i Mod 80, i \ 80)))
        Assert.Equal(5, p.GetCellBonus(1, 2, 4, StatusRecord.StatusField.Delay))
        p.AddCellYields(after, none, none)
        Assert.True(after > before)
        ' True answers the prompt of the second click, which drops Delay from 5 to 3.
        Play.Answer(True)
        Play.ClickCell(2, 4)
        Assert.Equal(3, p.GetCellBonus(1, 2, 4, StatusRecord.StatusField.Delay))
    End Sub

    <Fact>
    Public Sub BuildingIsOfferedOnlyOnTilesItsFlagAllows()
        Play.NewGame()
        ' Both buildings are unlocked first, so the counts depend only on the tile type passed.
        Globals.World.UnlockBuilding(1)
        Globals.World.UnlockBuilding(10)
        ' 農場 may stand on every tile, 鉱山 on tile types 3, 4 and 6 only.
        Assert.Equal(1, Globals.World.GetBuildingOptions(1, 100).Count)
        Assert.Equal(2, Globals.World.GetBuildingOptions(4, 100).Count)
    End Sub

End Class
