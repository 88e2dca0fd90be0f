''' <summary>
''' Checks that every area id 1 to 20, tech id 1 to 52 and item id 1 to 152 in the loaded data has
''' non-empty text, and that a new game starts with one more adventurer than pending cells.
''' </summary>
Public Class DataTests

    <Fact>
    Public Sub ShippedDataHoldsEveryIdTheCodeUses()
        Play.Start()
        For area As Integer = 1 To 20
            Assert.NotEqual("", Globals.World.GetTileDescription(area))
        Next
        For tech As Integer = 1 To 52
            Assert.NotEqual("", Globals.World.GetTechName(tech))
        Next
        For item As Integer = 1 To 152
            Assert.NotEqual("", Globals.Party.GetItemName(item))
        Next
    End Sub

    <Fact>
    Public Sub NewGameHasAUnitReadyToExplore()
        Play.NewGame()
        Assert.Equal(1, Globals.Party.GetAdventurerCount() - Globals.World.CountPendingCells())
        Assert.Equal(1, Globals.World.GetCellBonus(1, 2, 4, StatusRecord.StatusField.Delay))
    End Sub

End Class
