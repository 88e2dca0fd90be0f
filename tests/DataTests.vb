Public Class DataTests

    <Fact>
    Public Sub ShippedDataHoldsEveryIdTheCodeUses()
        Play.Start()
        For area As Integer = 1 To 20
            Assert.NotEqual("", GameState3.Profile.GetTileDescription(area))
        Next
        For tech As Integer = 1 To 52
            Assert.NotEqual("", GameState3.Profile.GetTechName(tech))
        Next
        For item As Integer = 1 To 152
            Assert.NotEqual("", GameState3.Display.GetItemName(item))
        Next
    End Sub

    <Fact>
    Public Sub NewGameHasAUnitReadyToExplore()
        Play.NewGame()
        Assert.Equal(1, GameState3.Display.GetAdventurerCount() - GameState3.Profile.CountPendingCells())
        Assert.Equal(1, GameState3.Profile.GetCellBonus(1, 2, 4, StatusRecord.StatusField.Delay))
    End Sub

End Class
