''' <summary>
''' Lets the player pick an idle adventurer from a grid and set three exploration policies (search,
''' battle, retreat), each shown as a group of three toggle buttons. Hovering a grid row draws that
''' adventurer's icon, charge bar, equipment and stored policies in the right-hand panel. Leaving
''' the grid shows the checked adventurer again, or blanks the panel. Checking a row records its ID
''' and enables OK, and the Confirmed event writes the three policies back to the party for that ID.
''' Policy state lives only in the buttons' LowerHalfImage flags: the f functions read these flags
''' and the p procedures set them.
''' </summary>
Public Class ExplorationPanel
    Inherits MessageDialog


    ''' <summary>
    ''' Grid of idle adventurers; its hover, leave, select and sound events drive most of this
    ''' dialog.
    ''' </summary>
    Private WithEvents cList As GraphicalGrid

    ''' <summary>
    ''' Search policy buttons; LowerHalfImage set to True marks the chosen option, and the p
    ''' procedures keep at most one set per group.
    ''' </summary>
    Private WithEvents cSearch1 As GraphicalButton
    Private WithEvents cSearch2 As GraphicalButton
    Private WithEvents cSearch3 As GraphicalButton


    Private WithEvents cBattle1 As GraphicalButton
    Private WithEvents cBattle2 As GraphicalButton
    Private WithEvents cBattle3 As GraphicalButton

    Private WithEvents cRetreat1 As GraphicalButton
    Private WithEvents cRetreat2 As GraphicalButton
    Private WithEvents cRetreat3 As GraphicalButton

    ''' <summary>
    ''' Edge length in pixels of one icon tile on the "ユニット一覧" sheet, and also the size the icon is
    ''' drawn at.
    ''' </summary>
    Private Const cIconSize As Integer = 70

    ''' <summary>
    ''' ID of the checked adventurer, or 0 when no row is checked; read by the leave handler,
    ''' GetSelectedUnitId and the save on confirm.
    ''' </summary>
    Private pSelectedID As Integer
    ''' <summary>
    ''' Gradient strip used as the charge bar; p本尊一覧表示 crops it to a width set by the charge value.
    ''' </summary>
    Private pImage As Bitmap


    Public Sub New(ByVal loc As Point, ByVal siz As Size, Optional ByVal title As String = "探索")
        MyBase.New(loc, siz, title)

        pSelectedID = 0

        ' The strip is 60 pixels wide, so at 6 pixels per charge point a charge of 10 fills it and
        ' a charge of 5 fills half (30 pixels).
        pImage = New Bitmap(60, 3)

        pImage.SetResolution(96.012!, 96.012!)

        Dim mG As Graphics = Graphics.FromImage(pImage)
        Dim c2 As Color = Color.FromArgb(255, 0, 0)
        Dim c As Color = Color.FromArgb(255, 215, 0)
        ' Horizontal gradient from red at x 0 to gold at the right edge, so a shorter crop shows
        ' mostly red.
        Dim lgBrush As New Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(pImage.Width, 0), c2, c)
        ' A pen 10 wide on a 3-pixel-high bitmap makes the single drawn line cover the whole
        ' strip.
        Dim mPen As New Pen(lgBrush, 10)
        mG.DrawLine(mPen, 0, 0, pImage.Width, pImage.Height)
        ' The drawing objects are disposed here; the bitmap itself is kept for every later redraw.
        mG.Dispose()
        mPen.Dispose()
        lgBrush.Dispose()

        ' Rows come from the party's idle adventurers, filtered using the world's assigned cells,
        ' with columns from the "探索" header set; the hover and select handlers need an "ID"
        ' column.
        cList = New GraphicalGrid(New Point(50, 50), Display.Image)
        With cList
            .CheckMode = False
            .MaxDisplayRows = 21
            .SetScrollBarImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.FindHeaders("探索"), Globals.Party.ListIdleAdventurers(Globals.World.GetAssignedCells()))
            .Enabled = True
            .Visible = True
        End With
        Display.Controls.Add(cList)

        ' Section labels are painted straight onto the display image rather than added as
        ' controls.
        Call Me.DrawText("探索方針", 600, 332, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)

        ' No button starts pressed, so every group is empty until a row is hovered or a button is
        ' pressed.
        cSearch1 = New GraphicalButton(New Point(540, 360), New Size(145, 25), GraphicalButton.DisplayMode.Highlight)
        With cSearch1
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "慎重", False, True)
            .Visible = True
            .Enabled = True
        End With
        Display.Controls.Add(cSearch1)

        cSearch2 = New GraphicalButton(New Point(620, 360), New Size(145, 25), GraphicalButton.DisplayMode.Highlight)
        With cSearch2
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "普通", False, True)
            .Visible = True
            .Enabled = True
        End With
        Display.Controls.Add(cSearch2)

        cSearch3 = New GraphicalButton(New Point(700, 360), New Size(145, 25), GraphicalButton.DisplayMode.Highlight)
        With cSearch3
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "大胆", False, True)
            .Visible = True
            .Enabled = True
        End With
        Display.Controls.Add(cSearch3)

        Call Me.DrawText("戦闘方針", 600, 400, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)

        cBattle1 = New GraphicalButton(New Point(540, 430), New Size(145, 25), GraphicalButton.DisplayMode.Highlight)
        With cBattle1
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "攻撃的", False, True)
            .Visible = True
            .Enabled = True
        End With
        Display.Controls.Add(cBattle1)

        cBattle2 = New GraphicalButton(New Point(620, 430), New Size(145, 25), GraphicalButton.DisplayMode.Highlight)
        With cBattle2
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "バランス", False, True)
            .Visible = True
            .Enabled = True
        End With
        Display.Controls.Add(cBattle2)

        cBattle3 = New GraphicalButton(New Point(700, 430), New Size(145, 25), GraphicalButton.DisplayMode.Highlight)
        With cBattle3
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "守備的", False, True)
            .Visible = True
            .Enabled = True
        End With
        Display.Controls.Add(cBattle3)

        Call Me.DrawText("帰還方針", 600, 470, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)

        cRetreat1 = New GraphicalButton(New Point(540, 500), New Size(145, 25), GraphicalButton.DisplayMode.Highlight)
        With cRetreat1
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "早め", False, True)
            .Visible = True
            .Enabled = True
        End With
        Display.Controls.Add(cRetreat1)

        cRetreat2 = New GraphicalButton(New Point(620, 500), New Size(145, 25), GraphicalButton.DisplayMode.Highlight)
        With cRetreat2
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "普通", False, True)
            .Visible = True
            .Enabled = True
        End With
        Display.Controls.Add(cRetreat2)

        cRetreat3 = New GraphicalButton(New Point(700, 500), New Size(145, 25), GraphicalButton.DisplayMode.Highlight)
        With cRetreat3
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "遅め", False, True)
            .Visible = True
            .Enabled = True
        End With
        Display.Controls.Add(cRetreat3)

    End Sub

    ''' <summary>
    ''' Returns 1 or 2 for the first or second pressed button, otherwise 3, so an empty group also
    ''' reports 3.
    ''' </summary>
    Private Function f方針_探索() As Integer
        If cSearch1.LowerHalfImage Then
            f方針_探索 = 1
        ElseIf cSearch2.LowerHalfImage Then
            f方針_探索 = 2
        Else
            f方針_探索 = 3
        End If
    End Function

    Private Function f方針_戦闘() As Integer
        If cBattle1.LowerHalfImage Then
            f方針_戦闘 = 1
        ElseIf cBattle2.LowerHalfImage Then
            f方針_戦闘 = 2
        Else
            f方針_戦闘 = 3
        End If
    End Function

    Private Function f方針_帰還() As Integer
        If cRetreat1.LowerHalfImage Then
            f方針_帰還 = 1
        ElseIf cRetreat2.LowerHalfImage Then
            f方針_帰還 = 2
        Else
            f方針_帰還 = 3
        End If
    End Function

    ''' <summary>
    ''' Clears all three buttons, then presses the one for iNum; 0 or any value outside 1 to 3
    ''' leaves the group empty, which the leave handler relies on.
    ''' </summary>
    Private Sub p方針_探索(ByVal iNum As Integer)
        cSearch1.LowerHalfImage = False
        cSearch2.LowerHalfImage = False
        cSearch3.LowerHalfImage = False
        Select Case iNum
            Case 1
                cSearch1.LowerHalfImage = True
            Case 2
                cSearch2.LowerHalfImage = True
            Case 3
                cSearch3.LowerHalfImage = True
        End Select
    End Sub

    Private Sub p方針_戦闘(ByVal iNum As Integer)
        cBattle1.LowerHalfImage = False
        cBattle2.LowerHalfImage = False
        cBattle3.LowerHalfImage = False
        Select Case iNum
            Case 1
                cBattle1.LowerHalfImage = True
            Case 2
                cBattle2.LowerHalfImage = True
            Case 3
                cBattle3.LowerHalfImage = True
        End Select
    End Sub

    Private Sub p方針_帰還(ByVal iNum As Integer)
        cRetreat1.LowerHalfImage = False
        cRetreat2.LowerHalfImage = False
        cRetreat3.LowerHalfImage = False
        Select Case iNum
            Case 1
                cRetreat1.LowerHalfImage = True
            Case 2
                cRetreat2.LowerHalfImage = True
            Case 3
                cRetreat3.LowerHalfImage = True
        End Select
    End Sub

    ''' <summary>
    ''' Redraws the right panel for the adventurer whose ID is iNum, then loads that adventurer's
    ''' stored policies into the buttons, replacing any choices not yet confirmed.
    ''' </summary>
    Private Sub p本尊一覧表示(ByVal iNum As Integer)
        ' The drop table ID serves as the unit ID for both the icon lookup and the area settings
        ' below.
        Dim ユニットID As Integer = Globals.Party.GetAdventurerDropTableId(iNum)
        ' Erases the panel area (540,50, 250x280) so the previous adventurer's drawing does not
        ' show through.
        Call Me.DrawBackgroundPart(540, 50, 250, 280)
        Dim x As Integer, y As Integer
        ' The row comes back in y and the column in x; for example column 2, row 1 becomes the
        ' source point (140,70) after scaling by cIconSize.
        Globals.Economy.TryGetIconPosition("ユニット", ユニットID, y, x)
        Call Me.DrawImageLayer(Globals.Images.GetImage("ユニット一覧"), 540, 50, x * cIconSize, y * cIconSize, cIconSize, cIconSize, True)
        ' Crop width is charge × 6, so a charge of 7 copies the left 42 pixels of the strip.
        Dim rctSrc As New Rectangle(0, 0, Globals.Party.GetAdventurerConditionValue(iNum, Unit.UnitStat.Charge) * 6, pImage.Height)
        Dim G As Graphics = Graphics.FromImage(Display.Image)
        ' Drawn just below the 70-pixel icon, which spans y 50 to 120.
        G.DrawImage(pImage, 545, 122, rctSrc, GraphicsUnit.Pixel)
        G.Dispose()

        ' The flags on this settings object decide which optional equipment rows appear.
        Dim ユニット資料 As ModeSettings = Globals.Party.GetArea(ユニットID)


        ' Weapon (slot 0) and armour (slot 1) always appear at fixed rows.
        Me.DrawText("武器", 540, 130, 100, 25, Color.White, StringAlignment.Center, StringAlignment.Center, True)
        Me.DrawText(Globals.Party.DescribeEquipment(iNum, 0, False), 640, 130, 150, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        Me.DrawText("防具", 540, 160, 100, 25, Color.White, StringAlignment.Center, StringAlignment.Center, True)
        Me.DrawText(Globals.Party.DescribeEquipment(iNum, 1, False), 640, 160, 150, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        Dim iCnt As Integer = 0
        Dim y1 As Integer = 190
        ' Optional rows start at y 190 and each one shown moves the next row down by 30. For
        ' example, with only gauntlets and shoes shown they sit at 190 and 220, and the accessory
        ' lands at 250.
        If ユニット資料.IsActive Then
            Me.DrawText("兜", 540, y1, 100, 25, Color.White, StringAlignment.Center, StringAlignment.Center, True)
            Me.DrawText(Globals.Party.DescribeEquipment(iNum, 5, False), 640, y1, 150, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
            y1 += 30
        End If
        If ユニット資料.IsEnabled Then
            Me.DrawText("篭手", 540, y1, 100, 25, Color.White, StringAlignment.Center, StringAlignment.Center, True)
            Me.DrawText(Globals.Party.DescribeEquipment(iNum, 2, False), 640, y1, 150, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
            y1 += 30
        End If
        If ユニット資料.IsLocked Then
            Me.DrawText("盾", 540, y1, 100, 25, Color.White, StringAlignment.Center, StringAlignment.Center, True)
            Me.DrawText(Globals.Party.DescribeEquipment(iNum, 4, False), 640, y1, 150, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
            y1 += 30
        End If
        If ユニット資料.IsVisible Then
            Me.DrawText("靴", 540, y1, 100, 25, Color.White, StringAlignment.Center, StringAlignment.Center, True)
            Me.DrawText(Globals.Party.DescribeEquipment(iNum, 3, False), 640, y1, 150, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
            y1 += 30
        End If
        ' The accessory (slot 6) always appears, right after whichever optional rows were drawn.
        Me.DrawText("装飾品", 540, y1, 100, 25, Color.White, StringAlignment.Center, StringAlignment.Center, True)
        Me.DrawText(Globals.Party.DescribeEquipment(iNum, 6, False), 640, y1, 150, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        y1 += 30
        ' Refreshes after all text is drawn so the panel appears in one update.
        Me.Display.Refresh()

        ' Stored type, skill and tier map to the search, battle and retreat groups; p方針保存 writes
        ' them back with the matching setters.
        Call p方針_探索(Globals.Party.GetAdventurerType(iNum))
        Call p方針_戦闘(Globals.Party.GetAdventurerSkill(iNum))
        Call p方針_帰還(Globals.Party.GetAdventurerTier(iNum))
    End Sub

    ''' <summary>
    ''' When the pointer leaves the grid, the checked adventurer is redrawn with stored policies;
    ''' with none checked, the panel and all three groups are cleared.
    ''' </summary>
    Private Sub p本尊一覧クリア() Handles cList.MouseLeft
        If pSelectedID > 0 Then
            Call p本尊一覧表示(pSelectedID)
        Else
            Call Me.DrawBackgroundPart(540, 50, 250, 280)

            Call p方針_探索(0)
            Call p方針_戦闘(0)
            Call p方針_帰還(0)

            Me.Display.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' x is the hovered row; its "ID" cell text is converted with CInt, which throws if the text is
    ''' not numeric.
    ''' </summary>
    Private Sub p本尊ホバー時処理(ByVal x As Integer, ByVal y As Integer) Handles cList.RowHovered
        Call p本尊一覧表示(CInt(cList.GetCellText(x, "ID")))
    End Sub

    ''' <summary>
    ''' The row's checked state decides both the selected ID and whether OK is enabled, so
    ''' confirming is offered only while a row is checked.
    ''' </summary>
    Private Sub p本尊グリッドセレクト変更時処理(ByVal x As Integer, ByVal y As Integer) Handles cList.RowSelected
        If cList.IsRowChecked(x) Then
            pSelectedID = CInt(cList.GetCellText(x, "ID"))
            OkEnabled = True
        Else
            pSelectedID = 0
            OkEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Each press handler selects its own option and clears the other two in its group.
    ''' </summary>
    Private Sub p方針探索慎重押下時() Handles cSearch1.Pressed
        Call p方針_探索(1)
    End Sub

    Private Sub p方針探索普通押下時() Handles cSearch2.Pressed
        Call p方針_探索(2)
    End Sub

    Private Sub p方針探索大胆押下時() Handles cSearch3.Pressed
        Call p方針_探索(3)
    End Sub

    Private Sub p方針戦闘攻撃的押下時() Handles cBattle1.Pressed
        Call p方針_戦闘(1)
    End Sub

    Private Sub p方針戦闘バランス押下時() Handles cBattle2.Pressed
        Call p方針_戦闘(2)
    End Sub

    Private Sub p方針戦闘守備的押下時() Handles cBattle3.Pressed
        Call p方針_戦闘(3)
    End Sub

    Private Sub p方針帰還早め押下時() Handles cRetreat1.Pressed
        Call p方針_帰還(1)
    End Sub

    Private Sub p方針帰還普通押下時() Handles cRetreat2.Pressed
        Call p方針_帰還(2)
    End Sub

    Private Sub p方針帰還遅め押下時() Handles cRetreat3.Pressed
        Call p方針_帰還(3)
    End Sub


    ''' <summary>
    ''' Returns 0 when no row is checked.
    ''' </summary>
    Public Function GetSelectedUnitId() As Integer
        Return pSelectedID
    End Function

    ''' <summary>
    ''' Reads the buttons when confirm fires, so the last hover or press decides what is saved; an
    ''' empty group is saved as 3 because of the f functions' fallback.
    ''' </summary>
    Private Sub p方針保存() Handles MyBase.Confirmed
        Globals.Party.SetAdventurerType(pSelectedID, f方針_探索())
        Globals.Party.SetAdventurerSkill(pSelectedID, f方針_戦闘())
        Globals.Party.SetAdventurerTier(pSelectedID, f方針_帰還())
    End Sub

    ''' <summary>
    ''' Forwards the grid's sound requests to the shared sound player by name.
    ''' </summary>
    Private Sub pサウンド再生(ByVal soundName As String) Handles cList.SoundRequested
        Globals.Sounds.Play(soundName)
    End Sub
End Class
