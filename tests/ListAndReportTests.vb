''' <summary>
''' The list control (GraphicalGrid) with the game's own table layouts, the kingdom screen's turn
''' report and log (GraphicalReportControl), and the drawing helpers they use.
''' </summary>
Public Class ListAndReportTests

    ''' <summary>
    ''' No button and no clicks; a delta of -120 is one wheel notch toward the user in Windows
    ''' Forms.
    ''' </summary>
    Private Shared Function Mouse(ByVal x As Integer, ByVal y As Integer, Optional ByVal delta As Integer = 0) As MouseEventArgs
        Return New MouseEventArgs(MouseButtons.None, 0, x, y, delta)
    End Function

    ''' <summary>
    ''' A unit list as the game's "Unit" table shows it: check, name, seven numbers and the ID.
    ''' </summary>
    Private Shared Function UnitList(ByVal ParamArray attack() As String) As GraphicalGrid
        Dim rows As New ArrayList
        For i As Integer = 0 To attack.Length - 1
            ' Cell 0 is the unchecked mark, cell 2 takes the attack text as given so sort tests
            ' can feed formatted numbers, and cell 9 is the 1-based ID.
            Dim rec As New Helpers.SortRecord(9)
            rec.SetCell(0, "0")
            rec.SetCell(1, "兵" & i)
            rec.SetCell(2, attack(i))
            For c As Integer = 3 To 8 : rec.SetCell(c, "5") : Next
            rec.SetCell(9, CStr(i + 1))
            rows.Add(rec)
        Next
        Dim grid As New GraphicalGrid(New Point(0, 0), New Bitmap(800, 600))
        ' Globals.Table must already be loaded, so both tests that build this list call Play.Start
        ' first.
        grid.LoadData(Globals.Table.FindHeaders("Unit"), rows)
        Return grid
    End Function

    Private Shared Function Lines(ByVal count As Integer, ByVal word As String) As String
        ' Joins numbered words with CRLF, so Lines(3, "行") gives 行1, 行2 and 行3 on three lines.
        Return String.Join(vbCrLf, Enumerable.Range(1, count).Select(Function(i) word & i))
    End Function

    Private Shared Function Log() As GraphicalReportControl
        Return CType(Play.Field(Play.NewGame(), "txLog"), GraphicalReportControl)
    End Function

    Private Shared Function WheelIndex(ByVal view As GraphicalReportControl) As Integer
        Return CInt(Play.Field(Play.Field(Play.Field(view, "Res"), "Scroll"), "Index"))
    End Function

    <Fact>
    Public Sub RowCheckedByCallIsUnmarkedWhenAnotherRowIsPicked()
        Play.Start()
        Dim grid As GraphicalGrid = UnitList("5", "5", "5")
        grid.SetRowChecked(1, True)
        Play.PickRow(grid, 2)
        Assert.False(grid.IsRowChecked(1))
        Assert.Equal(2, grid.SelectedRow)
    End Sub

    <Fact>
    Public Sub LoadedMarkIsReadFromTheCheckColumn()
        Dim headers As New Helpers.HeaderCollection()
        headers.SetCheckImage(New Bitmap(16, 32), 20)
        headers.SetGroupName("list")
        headers.AddTextHeader("数量", 50, StringAlignment.Far)
        headers.AddImageHeader()
        Dim rows As New ArrayList
        For i As Integer = 1 To 3
            ' Cell 1 holds the mark read from the check column, so only the third row, index 2,
            ' starts marked and becomes the selected row.
            Dim rec As New Helpers.SortRecord(1)
            rec.SetCell(0, CStr(i))
            rec.SetCell(1, If(i = 3, "1", "0"))
            rows.Add(rec)
        Next
        Dim grid As New GraphicalGrid(New Point(0, 0), New Bitmap(400, 300))
        grid.LoadData(headers.FindHeaders("list"), rows)
        Assert.Equal(2, grid.SelectedRow)
    End Sub

    <Fact>
    Public Sub HeaderClickSortsDecimalGroupedAndLargeNumbers()
        Play.Start()
        Dim grid As GraphicalGrid = UnitList("1,200", "3000000000", "2.5", "30")
        ' 攻撃 is the third column, from x 140 to 190.
        Play.Run(grid, "DisplayBox_MouseMove", Nothing, Mouse(160, 5))
        Play.Run(grid, "DisplayBox_Click", Nothing, EventArgs.Empty)
        ' Numeric order puts 2.5 first and 3000000000 last, where text order would start with
        ' 1,200; 3000000000 is also above the Int32 maximum of 2147483647, so grouped, decimal and
        ' wide values must all parse.
        Assert.Equal({"2.5", "30", "1,200", "3000000000"}, Enumerable.Range(0, 4).Select(Function(r) grid(r, 2)).ToArray())
    End Sub

    <Fact>
    Public Sub FirstShortReportOfTurnIsShown()
        Dim kingdom As KingdomScreen = Play.NewGame()
        Dim report As GraphicalReportControl = CType(Play.Field(kingdom, "txReport"), GraphicalReportControl)
        report.ResetPage()
        ' A copy is kept so the later page can be compared with it; the scan stops at the first
        ' pixel that differs.
        Dim blank As Bitmap = CType(report.Snapshot.Clone(), Bitmap)
        Play.Run(kingdom, "AddReport", "オートセーブしました")
        Dim drawn As Boolean
        For y As Integer = 0 To blank.Height - 1
            For x As Integer = 0 To blank.Width - 1
                If blank.GetPixel(x, y) <> report.Snapshot.GetPixel(x, y) Then drawn = True : Exit For
            Next
            If drawn Then Exit For
        Next
        Assert.True(drawn)
    End Sub

    <Fact>
    Public Sub LogLineWithBackslashIsDrawn()
        ' No assertion: the test passes when text with backslashes is laid out without throwing.
        Log().SetText("保存先 C:\Save\letk2_1.sav")
    End Sub

    <Fact>
    Public Sub WheelOverClearedLogDoesNothing()
        Dim view As GraphicalReportControl = Log()
        view.SetText(Lines(30, "行"))
        ' After ResetPage, a wheel notch must leave the scroll index at 0.
        view.ResetPage()
        Play.Run(view, "Display_MouseMove", Nothing, Mouse(5, 5))
        Play.Run(view, "Display_MouseWheel", Nothing, Mouse(5, 5, -120))
        Assert.Equal(0, WheelIndex(view))
    End Sub

    <Fact>
    Public Sub NewLogTextStartsTheWheelAtTheTop()
        Dim view As GraphicalReportControl = Log()
        view.SetText(Lines(30, "行"))
        Play.Run(view, "Display_MouseMove", Nothing, Mouse(5, 5))
        ' Three notches scroll the first text; new text must restart at 0, so one more notch gives
        ' 1, and one-line text gives 0 after a notch.
        For i As Integer = 1 To 3 : Play.Run(view, "Display_MouseWheel", Nothing, Mouse(5, 5, -120)) : Next
        view.SetText(Lines(30, "次"))
        Play.Run(view, "Display_MouseWheel", Nothing, Mouse(5, 5, -120))
        Assert.Equal(1, WheelIndex(view))
        view.SetText("一行")
        Play.Run(view, "Display_MouseWheel", Nothing, Mouse(5, 5, -120))
        Assert.Equal(0, WheelIndex(view))
    End Sub

    <Fact>
    Public Sub DesignerReportShowsText()
        Dim view As New GraphicalReportControl()
        ' Built with the parameterless constructor and given its image before any text.
        view.RenderImage(New Bitmap(400, 300))
        view.SetText("一行")
        Assert.Equal(1, Play.Field(Play.Field(view, "Res"), "LineCount"))
    End Sub

    <Fact>
    Public Sub CaptureOfControlAwayFromOriginCopiesThatControl()
        Dim f As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0), .Size = New Size(300, 200),
                                .FormBorderStyle = FormBorderStyle.None, .BackColor = Color.Blue, .TopMost = True}
        Dim pic As New PictureBox With {.Location = New Point(100, 60), .Size = New Size(40, 30), .BackColor = Color.Red}
        f.Controls.Add(pic)
        f.Show()
        ' Pumps messages for about 200 ms so the form is painted on screen before the capture.
        For i As Integer = 1 To 20 : Application.DoEvents() : Threading.Thread.Sleep(10) : Next
        Dim shot As Bitmap = Helpers.CaptureControl(CType(pic, Control))
        f.Close()
        ' Pixel (20, 15) is the middle of the 40 by 30 box; it is red only if the capture read the
        ' control's own screen area, since the form around it and at its origin is blue.
        Assert.Equal(Color.Red.ToArgb(), shot.GetPixel(20, 15).ToArgb())
    End Sub

End Class
