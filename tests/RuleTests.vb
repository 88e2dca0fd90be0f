Public Class RuleTests

    <Fact>
    Public Sub CountersRiseButStopAtTheirLimit()
        Play.NewGame()
        GameState3.Effects.AddFunds(999990)
        Assert.Equal(999990, GameState3.Effects.Funds)
        GameState3.Effects.AddFunds(20)
        Assert.Equal(999999, GameState3.Effects.Funds)
    End Sub

    <Fact>
    Public Sub ClickingARowChecksItAndClickingAgainClearsIt()
        Play.NewGame()
        Dim grid As New GraphicalGrid(New Point(0, 0), New Bitmap(800, 560))
        grid.LoadData(GameState3.Table.FindHeaders("探索"), GameState3.Display.ListIdleAdventurers(GameState3.Profile.GetAssignedCells()))
        Play.PickRow(grid, 0)
        Assert.True(grid.IsRowChecked(0))
        Play.PickRow(grid, 0)
        Assert.False(grid.IsRowChecked(0))
    End Sub

    <Fact>
    Public Sub NewGamePlaysMusicThroughTheSoundDevice()
        Play.NewGame()
        Assert.True(GameState3.Sounds.IsPlaying("bgm"))
        GameState3.Sounds.StopPlaying()
        Assert.False(GameState3.Sounds.IsPlaying("bgm"))
    End Sub

End Class
