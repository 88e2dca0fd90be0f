''' <summary>
''' Exercises saving and loading through the save menu, the reset a new game makes after a load,
''' reloading the settings file, play-time arithmetic and the system settings dialog. Every test
''' drives the one shared window through Play, so each answer to a modal dialog is queued before the
''' press that opens it, and answers are used in queue order. Settings changed through the dialog
''' are put back at the end of their test because the global state outlives it.
''' </summary>
Public Class MenuTests

    <Fact>
    Public Sub SaveThenContinueFromTitleRestoresTheGame()
        Play.NewGame()
        ' The slot picked later as row 3 must have no file, so its load command stays inactive.
        IO.File.Delete(IO.Path.Combine(Application.StartupPath, "Save", "letk2_4.sav"))
        ' The 123 marks the saved game; the turn and funds added after saving must be gone once it
        ' is loaded.
        Globals.Economy.AddFunds(123)
        Dim menu As Object = Play.Field(Play.Window, "cSaveLoad")
        Dim list As GraphicalGrid = CType(Play.Field(menu, "cList"), GraphicalGrid)
        Dim command As GraphicalLabel = CType(Play.Field(menu, "cCmd"), GraphicalLabel)
        Play.Press(CType(Play.Field(Play.Kingdom(), "cmdSave"), GraphicalButton))
        ' Row 2 is the slot written as letk2_3.sav.
        Play.PickRow(list, 2)
        ' Queued before the press, because the confirmation is modal and is answered from the
        ' watcher's timer while it is open.
        Play.Answer(True)
        Play.Press(command)
        Assert.True(IO.File.Exists(IO.Path.Combine(Application.StartupPath, "Save", "letk2_3.sav")))
        Play.NextTurn()
        Globals.Economy.AddFunds(1000)
        Play.Answer(True)
        Play.Press(CType(Play.Field(menu, "cTitle"), GraphicalLabel))
        Assert.True(CType(Play.Field(Play.Field(Play.Window, "cTitle"), "lblContinue"), Label).Visible)
        ' Continue reopens the same menu object, so the list and command fetched earlier are still
        ' the live controls.
        Play.Run(Play.Field(Play.Window, "cTitle"), "lblContinue_Click", Nothing, EventArgs.Empty)
        Play.PickRow(list, 3)
        Assert.False(command.IsActive)
        Play.PickRow(list, 2)
        Play.Answer(True)
        Play.Press(command)
        Assert.Equal(123, Globals.Economy.Funds)
        ' Month 1 is the month at save time; the turn passed afterwards must be undone.
        Assert.Equal(1, Globals.Economy.GetMonth())
    End Sub

    <Fact>
    Public Sub NewGameAfterLoadStartsAtTurnZero()
        Play.NewGame()
        Dim state() As String = Globals.Party.SaveState().Split("/"c)
        ' Field 5 of the party state holds the turn, as the assert below shows.
        state(5) = "5"
        Globals.Party.LoadState(Join(state, "/"))
        Globals.Economy.LoadSaveString("1:2:3/1/0/0/0/5/0/1/False/False")
        Assert.Equal(5, Globals.Party.GetTurn())
        Play.NewGame()
        Assert.Equal(0, Globals.Party.GetTurn())
        ' The economy string loaded above starts with other values, so this prefix shows that the
        ' new game reset it.
        Assert.StartsWith("0:0:0/", Globals.Economy.ToSaveString())
    End Sub

    <Fact>
    Public Sub SettingsLoadAgainFromTheSameFile()
        Dim path As String = IO.Path.Combine(Application.StartupPath, "reload.xml")
        IO.File.Delete(path)
        Dim store As New SettingsStore()
        store.Load(path)
        store("bgm") = "30"
        ' Save writes back to the path given to the last Load, so the second Load must find the
        ' file and return True.
        store.Save()
        Assert.True(store.Load(path))
        Assert.Equal("30", store("bgm"))
    End Sub

    <Fact>
    Public Sub PlayTimeCarriesSecondsIntoMinutes()
        Dim clock As New Helpers.ClockTime()
        clock.ParseTime("1:59:50")
        ' 50 + 15 seconds is 65, leaving 5 and carrying a minute; 59 + 1 minutes carries into the
        ' first field, giving 2:0:5 with no zero padding.
        Assert.Equal("2:0:5", clock.FormatSeconds(15))
    End Sub

    <Fact>
    Public Sub SettingsAreStoredOnClose()
        Play.NewGame()
        Dim before As String = Globals.Settings("bgm")
        ' The dialog opened by cmdSystem gets this answer: a press at x 200 on the music slider
        ' raises bgm by 10, cAutoSave2 pressed twice leaves autosave False, and OK closes it.
        Play.Answer(Sub(f)
                        Dim bgm As Object = Play.Field(f, "cBGM")
                        Play.Run(bgm, "csMouseMove_Display", Nothing, New MouseEventArgs(MouseButtons.None, 0, 200, 10, 0))
                        Play.Run(bgm, "csMouseDown_Display", Nothing, New MouseEventArgs(MouseButtons.Left, 1, 200, 10, 0))
                        Play.Press(CType(Play.Field(f, "cPlay"), GraphicalLabel))
                        Play.Press(CType(Play.Field(f, "cMSG4"), GraphicalButton))
                        Play.Press(CType(Play.Field(f, "cAutoSave2"), GraphicalButton))
                        Play.Press(CType(Play.Field(f, "cAutoSave2"), GraphicalButton))
                        Play.Confirm(f)
                    End Sub)
        Play.Press(CType(Play.Field(Play.Kingdom(), "cmdSystem"), GraphicalButton))
        Assert.Equal(CStr(CInt(before) + 10), Globals.Settings("bgm"))
        Assert.True(Globals.Sounds.IsPlaying("coin"))
        Assert.Equal("4", Globals.Settings("messageform"))
        Assert.Equal("False", Globals.Settings("autosave"))
        ' Restored because later tests read the same global settings.
        Globals.Settings("bgm") = before
        Globals.Settings("messageform") = "6"
        Globals.Settings("autosave") = "True"
    End Sub

End Class
