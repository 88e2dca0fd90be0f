''' <summary>
''' Checks game rules: funds stop at 999999, a grid row toggles its check, and a new game starts
''' music.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub CountersRiseButStopAtTheirLimit()
        Play.NewGame()
        Globals.Economy.AddFunds(999990)
        Assert.Equal(999990, Globals.Economy.Funds)
        ' 999990 + 20 would be 1000010, so the total is held at 999999.
        Globals.Economy.AddFunds(20)
        Assert.Equal(999999, Globals.Economy.Funds)
    End Sub

    <Fact>
    Public Sub ClickingARowChecksItAndClickingAgainClearsIt()
        Play.NewGame()
        ' The grid draws on its own bitmap, off screen; for PickRow, row 0 is its first data row
        ' under the header.
        Dim grid As New GraphicalGrid(New Point(0, 0), New Bitmap(800, 560))
        grid.LoadData(Globals.Table.FindHeaders("探索"), Globals.Party.ListIdleAdventurers(Globals.World.GetAssignedCells()))
        Play.PickRow(grid, 0)
        Assert.True(grid.IsRowChecked(0))
        Play.PickRow(grid, 0)
        Assert.False(grid.IsRowChecked(0))
    End Sub

    <Fact>
    Public Sub NewGamePlaysMusicThroughTheSoundDevice()
        Play.NewGame()
        Assert.True(Globals.Sounds.IsPlaying("bgm"))
        Globals.Sounds.StopPlaying()
        Assert.False(Globals.Sounds.IsPlaying("bgm"))
    End Sub

End Class
