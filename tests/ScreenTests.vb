''' <summary>
''' Checks the main window and kingdom screen: closing during a turn, storing settings on quit,
''' skipping the opening, trade offers, the ranking message and the minimap. Each test starts from
''' the shared window through Play; an answer queued with Play.Answer runs inside the modal loop of
''' the next dialog, which is why a close attempt or a timer can be started from within one. A
''' dialog with no queued answer left is cancelled.
''' </summary>
Public Class ScreenTests

    <Fact>
    Public Sub CloseIsRefusedDuringTurnAndQuitStoresSettings()
        Play.NewGame()
        For i As Integer = 1 To 11 : Globals.Economy.AdvanceTurn(0, 0, 0, False, False) : Next
        Dim openDuringTurn As Boolean
        ' Close is tried while a turn message is open; the window must still be visible
        ' afterwards.
        Play.Answer(Sub(f)
                        Play.Window.Close()
                        openDuringTurn = Play.Window.Visible
                        f.DialogResult = DialogResult.OK
                    End Sub)
        Play.NextTurn()
        Assert.True(openDuringTurn)
        ' Calling the closed handler directly leaves the shared window open; Globals.Images is put
        ' back afterwards so later tests keep the same cache.
        Dim images As ImageCache = Globals.Images
        Play.Run(Play.Window, "MainWindow_FormClosed", Play.Window, New FormClosedEventArgs(CloseReason.UserClosing))
        Globals.Images = images
        Dim stored As New SettingsStore()
        ' The handler is expected to have written setting.xml in the startup folder with the
        ' window position and message setting.
        Assert.True(stored.Load(IO.Path.Combine(Application.StartupPath, "setting.xml")))
        Assert.Equal(CStr(Play.Window.Left), stored("left"))
        Assert.Equal(Globals.Settings("messageform"), stored("messageform"))
    End Sub

    <Fact>
    Public Sub ClickOnOpeningSkipsItToKingdom()
        Play.Start()
        Dim movie As Object = Play.Field(Play.Field(Play.Window, "cOpening"), "cMovie")
        ' Answering OK before the opening lets it play; the timer, started only from that answer,
        ' then clicks the movie 300 ms later to skip it.
        Dim skip As New Timer With {.Interval = 300}
        AddHandler skip.Tick, Sub()
                                  skip.Enabled = False
                                  Play.Run(movie, "Display_Click", Nothing, EventArgs.Empty)
                              End Sub
        Play.Answer(Sub(f)
                        skip.Enabled = True
                        f.DialogResult = DialogResult.OK
                    End Sub)
        Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Play.Run(Play.Field(Play.Window, "cTitle"), "lblStart_Click", Nothing, EventArgs.Empty)
        ' The whole start, skip included, must take between 2 and 6 seconds.
        Assert.InRange(watch.ElapsedMilliseconds, 2000, 6000)
        Assert.Equal(1, Play.Field(Play.Kingdom(), "currentArea"))
        Assert.True(CType(Play.Field(Play.Kingdom(), "Disp"), PictureBox).Visible)
        ' Same cell bonus as a new game that declined the opening.
        Assert.Equal(6, Globals.World.GetCellBonus(1, 3, 4, StatusRecord.StatusField.Delay))
    End Sub

    <Fact>
    Public Sub TradeHouseBringsOffers()
        Play.NewGame()
        Globals.Economy.AddFunds(100000)
        Globals.Economy.AddResources(100000)
        Globals.World.AssignBuilding(1, 2, 4, 7)
        Dim offers As Integer
        ' The single queued answer counts the first dialog any turn opens and later ones are
        ' cancelled, so the loop stops as soon as one appears within ten turns.
        Play.Answer(Sub(f)
                        offers += 1
                        f.DialogResult = DialogResult.Cancel
                    End Sub)
        For i As Integer = 1 To 10
            Play.NextTurn()
            If offers > 0 Then Exit For
        Next
        Assert.Equal(1, offers)
    End Sub

    <Fact>
    Public Sub RankingListsHigherScoreFirst()
        Play.NewGame()
        Dim prize, count As Integer
        Dim msg As String = Globals.World.BuildRankingMessage(1, 1, 0, 100000, 0, 0, 1, 0, "", 0, 0, prize, count)
        ' Every figure written as (Np) in the message is read as a score, in message order.
        Dim scores = Text.RegularExpressions.Regex.Matches(msg, "\((\d+)p\)").Cast(Of Text.RegularExpressions.Match).Select(Function(m) CInt(m.Groups(1).Value)).ToList()
        Assert.True(scores.Count > 5)
        Assert.Equal(scores.OrderByDescending(Function(s) s), scores)
        Assert.Contains("1位  <color=#ffd700>　ロンデール王国</color>(100000p)", msg)
        ' prize and count are filled through the ByRef arguments of BuildRankingMessage.
        Assert.Equal(147, prize)
        Assert.Equal(10, count)
    End Sub

    ''' <summary>
    ''' A new game whose area 2 is explored, and its minimap.
    ''' </summary>
    Private Shared Function Minimap() As Object
        Play.NewGame()
        ' Enabling block ID2 and regenerating the map puts area 2 on the minimap.
        Play.Field(Globals.World, "blockList")("ID2").IsEnabled = True
        Play.Kingdom().GenerateMap()
        Return Play.Field(Play.Kingdom(), "cMap")
    End Function

    <Fact>
    Public Sub MinimapShowsTheClickedArea()
        Dim map As Object = Minimap()
        Play.Run(map, "Disp_MouseMove", Nothing, New MouseEventArgs(MouseButtons.None, 0, 45, 12, 0))
        ' The pixel at (45, 12) lies in area 2, so the click moves the kingdom screen there.
        Play.Run(map, "Disp_Click", Nothing, EventArgs.Empty)
        Assert.Equal(2, Play.Field(Play.Kingdom(), "currentArea"))
        Dim shown As Integer
        ' The answer only counts; it sets no result, so the watcher cancels the still-open dialog
        ' on a later tick.
        Play.Answer(Sub(f) shown += 1)
        Play.ClickCell(1, 1)
        Assert.Equal(1, shown)
    End Sub

    <Fact>
    Public Sub MinimapIgnoresUnknownColoursAndDragsOutside()
        Dim map As Object = Minimap()
        Dim shown As Bitmap = CType(CType(Play.Field(map, "Disp"), PictureBox).Image, Bitmap)
        Dim fog As Color = shown.GetPixel(45, 12)
        ' An edge pixel of the mask blends two area colours and so matches no area.
        Dim mask As Bitmap = Globals.Images.GetImage("ミニマップmask")
        Dim edge As Color = mask.GetPixel(46, 12)
        ' This colour matches no area, so the click that follows must leave the area unchanged;
        ' Finally restores the pixel because the mask comes from the shared image cache.
        mask.SetPixel(46, 12, Color.FromArgb(55, 192, 70))
        Try
            Play.Run(map, "Disp_MouseMove", Nothing, New MouseEventArgs(MouseButtons.None, 0, 45, 12, 0))
            Play.Run(map, "Disp_MouseMove", Nothing, New MouseEventArgs(MouseButtons.None, 0, 46, 12, 0))
            Play.Run(map, "Disp_Click", Nothing, EventArgs.Empty)
        Finally
            mask.SetPixel(46, 12, edge)
        End Try
        Assert.Equal(1, Play.Field(Play.Kingdom(), "currentArea"))
        Play.Run(map, "Disp_MouseMove", Nothing, New MouseEventArgs(MouseButtons.Left, 0, 200, 150, 0))
        ' The hover highlight is drawn over the fog; RedrawCanvas puts the fog back.
        Play.Run(map, "Disp_MouseMove", Nothing, New MouseEventArgs(MouseButtons.None, 0, 45, 12, 0))
        ' The image is read again after the hover before it is compared.
        shown = CType(CType(Play.Field(map, "Disp"), PictureBox).Image, Bitmap)
        Assert.NotEqual(fog, shown.GetPixel(45, 12))
        Play.Run(map, "RedrawCanvas")
        Assert.Equal(fog, shown.GetPixel(45, 12))
    End Sub

End Class
