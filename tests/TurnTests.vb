''' <summary>
''' Checks one turn after a new game: the month becomes 2, funds equal the cell yields less 3, and
''' resources equal the yields.
''' </summary>
Public Class TurnTests

    <Fact>
    Public Sub NewTurnAddsYieldsAndPaysUpkeep()
        Play.NewGame()
        Assert.Equal(6, Globals.World.GetCellBonus(1, 3, 4, StatusRecord.StatusField.Delay))
        Dim food, resources, funds As Integer
        ' AddCellYields fills the three ByRef totals from the state before the turn is taken.
        Globals.World.AddCellYields(food, resources, funds)
        Play.NextTurn()
        Assert.Equal(2, Globals.Economy.GetMonth())
        Assert.Equal(funds - 3, Globals.Economy.Funds)
        Assert.Equal(resources, Globals.Economy.Resources)
    End Sub

End Class
