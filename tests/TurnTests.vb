Public Class TurnTests

    <Fact>
    Public Sub NewTurnAddsYieldsAndPaysUpkeep()
        Play.NewGame()
        Assert.Equal(6, GameState3.Profile.GetCellBonus(1, 3, 4, StatusRecord.StatusField.Delay))
        Dim food, resources, funds As Integer
        GameState3.Profile.AddCellYields(food, resources, funds)
        Play.NextTurn()
        Assert.Equal(2, GameState3.Effects.GetMonth())
        Assert.Equal(funds - 3, GameState3.Effects.Funds)
        Assert.Equal(resources, GameState3.Effects.Resources)
    End Sub

End Class
