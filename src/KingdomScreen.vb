' Draws a kingdom's main view onto one bitmap owned by a PictureBox and turns mouse and button
' input on it into dialogs, world changes and whole turns. The constructor builds that bitmap, 21
' per-area map bitmaps, a minimap and the menu buttons. GenerateMap must then render every area
' bitmap before an area can be shown, and RefreshDisplay paints the status panels and makes the
' screen visible and enabled. Hovering the 8 by 5 tile grid highlights a tile and shows its state,
' a click opens the dialog for that state, and the next-turn button runs a full turn whose report
' lines gather in sThisTurn. Disp.Enabled works as a lock: most handlers exit while it is false,
' and the tech, save, load and turn handlers set it false.
Partial Public Class KingdomScreen

    ''' <summary>
    ''' Raised after Disp has been disabled, so further input on this screen is ignored until Disp
    ''' is enabled again, for example by RefreshDisplay.
    ''' </summary>
    Public Event TechPicked As TechRequested
    ''' <summary>
    ''' The argument is "save" or "load". Disp is disabled right after the event is raised, so a
    ''' handler that reads Disp.Enabled still sees it enabled.
    ''' </summary>
    Public Event SaveLoadPicked As SaveLoadRequested
    ''' <summary>
    ''' Raised only when the upkeep payment fails at the start of a turn, and always straight after
    ''' TurnEnded.
    ''' </summary>
    Public Event BlockedTurn As TurnBlocked
    ''' <summary>
    ''' Raised first in NextTurn, before any flag is reset or any yield is applied.
    ''' </summary>
    Public Event TurnBegan As TurnStarted
    ''' <summary>
    ''' Raised at the end of both turn paths, the completed one and the one blocked by upkeep.
    ''' </summary>
    Public Event TurnEnded As TurnFinished
    ''' <summary>
    ''' Raised only when the "autosave" setting is true, after every trade, report and flag change
    ''' of the turn but before the area bitmaps are re-rendered.
    ''' </summary>
    Public Event AutoSaveNeeded As AutoSaveRequested

    '定数
    Private Const TileSize As Integer = 80 'タイルサイズ
    ''' <summary>
    ''' Left edge of the map on Disp's image. It is also the source x in the "王国風景" background, so
    ''' area bitmaps copy the scenery that lies under the map.
    ''' </summary>
    Private Const MapLeft As Integer = 400 'マップArea表示位置
    ''' <summary>
    ''' Top edge of the map, used in the same two ways as MapLeft.
    ''' </summary>
    Private Const MapTop As Integer = 180 'マップArea表示位置
    ''' <summary>
    ''' 640 is 8 tiles of 80 pixels, which matches the 8 columns that RenderArea draws and the
    ''' column range that DispMouseMove accepts.
    ''' </summary>
    Private Const MapWidth As Integer = 640 'マップArea横幅
    ''' <summary>
    ''' 400 is 5 tiles of 80 pixels, which matches the 5 rows drawn per area.
    ''' </summary>
    Private Const MapHeight As Integer = 400 'マップArea縦幅
    ''' <summary>
    ''' Side of each square menu button, also passed to SetImagePair as the cell size of the button
    ''' images.
    ''' </summary>
    Private Const MenuButtonSize As Integer = 50 'メニューボタンサイズ

    '変数
    Private areaBitmaps(20) As Bitmap 'Area部分背景

    '参照元
    Private WithEvents Disp As PictureBox
    ''' <summary>
    ''' Minimap above the area-name box. Its AreaClicked event switches the shown area, and its
    ''' hover events write the hovered area's name under it.
    ''' </summary>
    Private WithEvents cMap As MapView
    ''' <summary>
    ''' The menu buttons raise MessageRaised when pressed and SoundRequested with a sound name; each
    ''' event has its own handler below.
    ''' </summary>
    Private WithEvents cmdTech As GraphicalButton
    Private WithEvents cmdUnit As GraphicalButton
    Private WithEvents cmdItem As GraphicalButton
    Private WithEvents cmdOrganize As GraphicalButton
    Private WithEvents cmdSave As GraphicalButton
    Private WithEvents cmdLoad As GraphicalButton
    Private WithEvents cmdSystem As GraphicalButton
    Private WithEvents cmdNextTurn As GraphicalButton
    ''' <summary>
    ''' Paged log that shows the previous turn's report between turns. It shares its rectangle with
    ''' txReport, and only one of the two is visible at a time.
    ''' </summary>
    Private txLog As GraphicalReportControl
    ''' <summary>
    ''' Scrolling report that is shown only while NextTurn runs and receives each line as AddReport
    ''' adds it.
    ''' </summary>
    Private txReport As GraphicalReportControl

    ''' <summary>
    ''' Area index, 1 to 20, used to pick the area bitmap and for every world lookup. GenerateMap
    ''' sets it to 1, and a minimap click changes it.
    ''' </summary>
    Private currentArea As Integer
    ''' <summary>
    ''' One-based row of the tile under the mouse, or 0 when the mouse is off the map. DispMouseUp
    ''' acts on this stored tile, not on the click position.
    ''' </summary>
    Private hoverTileRow As Integer
    ''' <summary>
    ''' One-based column of the hovered tile; 0 together with the row means no tile is hovered.
    ''' </summary>
    Private hoverTileCol As Integer

    ''' <summary>
    ''' Text of the current turn's report. NextTurn clears it, AddReport appends to it, and at the
    ''' end of the turn it is copied into txLog.
    ''' </summary>
    Private sThisTurn As String = "" '今ターンのレポート記録

    '処理
    Private Sub DrawTile(ByRef g As Graphics, ArIndex As Integer, YIndex As Integer, XIndex As Integer, Optional NoInfo As Boolean = False)
        ' Draws one tile into an area bitmap, so px and py start at 0 and MapLeft and MapTop are
        ' not added. The cell's Delay field picks one of three looks, and its Shield, Energy, Ammo
        ' and Armor fields give the terrain icon, resource icon, building icon and unit id.
        Dim px As Integer
        Dim py As Integer
        Dim terrain As Integer
        Dim resource As Integer
        Dim unitImage As Integer
        Dim unitId As Integer
        Dim building As Integer
        Dim foodYield As Integer
        Dim resourceYield As Integer
        Dim SR As SolidBrush
        Dim FT As Font
        Dim rcf As RectangleF = Nothing
        Dim sf As StringFormat
        Dim sheetRow As Integer
        Dim sheetCol As Integer
        Dim tradeYield As Integer

        '座標作成
        terrain = Globals.World.GetCellBonus(ArIndex, YIndex, XIndex, StatusRecord.StatusField.Shield)
        resource = Globals.World.GetCellBonus(ArIndex, YIndex, XIndex, StatusRecord.StatusField.Energy)
        ' Building icon index; 0 means the tile has no building to draw.
        building = Globals.World.GetCellBonus(ArIndex, YIndex, XIndex, StatusRecord.StatusField.Ammo)
        ' Unit id; any value above 0 means a unit is on the tile, and it is used for that unit's
        ' image and bar.
        unitId = Globals.World.GetCellBonus(ArIndex, YIndex, XIndex, StatusRecord.StatusField.Armor)
        ' Tile origin inside the 640 by 400 bitmap: column 3, row 2 gives px 160, py 80.
        px = (XIndex - 1) * TileSize
        py = (YIndex - 1) * TileSize

        '地形描画
        Select Case Globals.World.GetCellBonus(ArIndex, YIndex, XIndex, StatusRecord.StatusField.Delay)
            Case 0 '未探索
            Case 1, 2 '探索可能，探索中

                '背景描画

                Globals.Economy.TryGetIconPosition("タイル", terrain, sheetRow, sheetCol)
                ' TryGetIconPosition fills sheetRow and sheetCol. The source cell is 80 by 80 at
                ' column times 80 and row times 80, so sheet cell row 1, column 2 is read from
                ' (160, 80).
                g.DrawImage(Globals.Images.GetImage("半透明地形一覧"), px, py, New Rectangle(sheetCol * TileSize, sheetRow * TileSize, TileSize, TileSize), GraphicsUnit.Pixel)

                '探索進捗バー描画

                Dim iMax As Integer
                Dim iNow As Integer
                Dim iPoint As Integer

                ' MaxCharge is the full amount of progress and Charge the amount reached; their
                ' ratio sets the bar height.
                iMax = Globals.World.GetCellBonus(ArIndex, YIndex, XIndex, StatusRecord.StatusField.MaxCharge)
                iNow = Globals.World.GetCellBonus(ArIndex, YIndex, XIndex, StatusRecord.StatusField.Charge)

                ' Scales progress to a 60-pixel bar: Charge 3 of MaxCharge 12 gives 0.25 times 60,
                ' so 15 pixels.
                iPoint = CInt(iNow / iMax * 60)

                ' No bar is drawn until at least one pixel of progress is reached.
                If iPoint > 0 Then

                    ' The bar grows upward from a fixed bottom at py plus 70. The source is cut
                    ' from the bottom of the 60-pixel strip, so 15 pixels draws strip rows 45 to
                    ' 60 at tile rows 55 to 70.
                    g.DrawImage(Globals.Images.GetImage("タイル探索"), px + 2, py + 70 - iPoint, New Rectangle(0, 60 - iPoint, 5, iPoint), GraphicsUnit.Pixel)

                End If

                'ユニットがいる場合

                If unitId > 0 Then

                    'ユニット描画

                    unitImage = Globals.Party.GetAdventurerDropTableId(unitId)
                    Globals.Economy.TryGetIconPosition("ユニット", unitImage, sheetRow, sheetCol)
                    ' Unit sheet cells are 70 by 70, and the 5-pixel offset centres a 70-pixel
                    ' image in the 80-pixel tile.
                    g.DrawImage(Globals.Images.GetImage("ユニット一覧"), px + 5, py + 5, New Rectangle(sheetCol * 70, sheetRow * 70, 70, 70), GraphicsUnit.Pixel)

                    'HPバー描画

                    iPoint = Globals.Party.GetAdventurerRank(unitId)
                    ' This bar sits at the tile's right edge (px plus 73), and the progress bar
                    ' sits at its left edge (px plus 2).
                    g.DrawImage(Globals.Images.GetImage("タイル耐久"), px + 73, py + 70 - iPoint, New Rectangle(0, 60 - iPoint, 5, iPoint), GraphicsUnit.Pixel)

                End If

            Case 3, 4, 5, 6 '開拓可能，開拓中，改善解体可能，解体中

                '背景描画

                Globals.Economy.TryGetIconPosition("タイル", terrain, sheetRow, sheetCol)
                ' The opaque terrain sheet is used here, and the translucent one for states 1 and
                ' 2.
                g.DrawImage(Globals.Images.GetImage("地形一覧"), px, py, New Rectangle(sheetCol * TileSize, sheetRow * TileSize, TileSize, TileSize), GraphicsUnit.Pixel)

                '建物描画

                Globals.Economy.TryGetIconPosition("改善", building, sheetRow, sheetCol)
                ' The icon lookup above runs for every tile, but its result is used only when a
                ' building is present.
                If building > 0 Then
                    g.DrawImage(Globals.Images.GetImage("建物一覧"), px, py, New Rectangle(sheetCol * TileSize, sheetRow * TileSize, TileSize, TileSize), GraphicsUnit.Pixel)
                End If

                '資源描画

                If resource > 0 Then
                    ' The resource icon is drawn over the building, and the "タイル情報" overlay is
                    ' drawn over both.
                    Globals.Economy.TryGetIconPosition("資源", resource, sheetRow, sheetCol)
                    g.DrawImage(Globals.Images.GetImage("資源一覧"), px, py, New Rectangle(sheetCol * TileSize, sheetRow * TileSize, TileSize, TileSize), GraphicsUnit.Pixel)
                End If

                '背景描画
                g.DrawImage(Globals.Images.GetImage("タイル情報"), px, py, New Rectangle(0, 0, TileSize, TileSize), GraphicsUnit.Pixel)

                '生産値描画

                Globals.World.ComputeCellYield(ArIndex, YIndex, XIndex, foodYield, resourceYield, tradeYield)
                ' The font, brush and format are made for each tile that has yields and are
                ' disposed after its three numbers are drawn.
                FT = New Font("MS UI Gothic", 14)
                SR = New SolidBrush(Color.Gold)
                sf = New StringFormat()
                sf.Alignment = StringAlignment.Far
                sf.LineAlignment = StringAlignment.Far

                ' The numbers are right and bottom aligned in 28 by 20 boxes at px plus 15,
                ' stacked 20 pixels apart at py plus 15, 35 and 55.
                rcf.X = px + 15
                rcf.Y = py + 15
                rcf.Width = 28
                rcf.Height = 20
                g.DrawString(foodYield.ToString(), FT, SR, rcf, sf)
                rcf.Y += 20
                g.DrawString(resourceYield.ToString(), FT, SR, rcf, sf)
                rcf.Y += 20
                g.DrawString(tradeYield.ToString(), FT, SR, rcf, sf)

                FT.Dispose()
                SR.Dispose()
                sf.Dispose()

        End Select

        'タイルライン描画

        g.DrawImage(Globals.Images.GetImage("タイルライン"), px, py + TileSize - 3, New Rectangle(0, 0, TileSize, 3), GraphicsUnit.Pixel)

    End Sub
    ''' <summary>
    ''' Restores the 180 by 22 status strip at (600, 150) from the background. Disp's image was made
    ''' the size of the background, so source and destination coordinates are the same.
    ''' </summary>
    Private Sub ClearTileStatus(ByRef g As Graphics)
        g.DrawImage(Globals.Images.GetImage("王国風景"), 600, 150, New Rectangle(600, 150, 180, 22), GraphicsUnit.Pixel)
    End Sub
    ''' <summary>
    ''' Writes the hovered tile's state text into the status strip of Disp's image, always for
    ''' currentArea. The strip is cleared first so shorter text does not leave pieces of longer text
    ''' behind.
    ''' </summary>
    Private Sub DrawTileStatus(ByRef g As Graphics, YIndex As Integer, XIndex As Integer)
        Dim rcf As New RectangleF(600, 155, 180, 20)
        Dim s As String
        Dim tileState As Integer
        Dim SR As SolidBrush
        Dim FT As Font
        Dim sf As StringFormat

        'バックを描画

        Me.ClearTileStatus(g)

        '描画

        s = ""
        ' Uses the same Delay state codes, 0 to 6, that DrawTile and DispMouseUp use.
        tileState = Globals.World.GetCellBonus(currentArea, YIndex, XIndex, StatusRecord.StatusField.Delay)

        ' The text is centred and bottom aligned in a 180 by 20 box at y 155, inside the strip
        ' that ClearTileStatus restores.
        FT = New Font("MS UI Gothic", 13)
        SR = New SolidBrush(Color.White)
        sf = New StringFormat()
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Far

        ' A state outside 0 to 6 leaves s empty, so only the cleared strip shows.
        Select Case tileState

            Case 0 '未探索
                s = "探索できません"
            Case 1
                s = "探索できます"
            Case 2
                Dim explorer As Integer
                ' While a tile is in state 2, its Armor field holds the id of the unit exploring
                ' it, and that unit's name is shown in brackets.
                explorer = Globals.World.GetCellBonus(currentArea, YIndex, XIndex, StatusRecord.StatusField.Armor)
                s = "探索中(" & Globals.Party.GetAdventurerName(explorer) & ")"
            Case 3
                s = "改善を建設できます"
            Case 4
                ' In state 4 the Cooldown field holds the months left, so a value of 3 reads
                ' "改善を建設中(3ヶ月)".
                s = "改善を建設中(" & CStr(Globals.World.GetCellBonus(currentArea, YIndex, XIndex, StatusRecord.StatusField.Cooldown)) & "ヶ月)"
            Case 5
                s = "改善を解体できます"
            Case 6
                s = "王都は解体できません"

        End Select

        g.DrawString(s, FT, SR, rcf, sf)
        FT.Dispose()
        SR.Dispose()
        sf.Dispose()

    End Sub
    ''' <summary>
    ''' Draws the 3-pixel line at the bottom of a tile straight onto Disp's image, so MapLeft and
    ''' MapTop are added here. The line image holds two bands: the normal one at source y 0 and the
    ''' highlighted one at source y 3.
    ''' </summary>
    Private Sub DrawTileLine(ByRef g As Graphics, YIndex As Integer, XIndex As Integer, highlighted As Boolean)
        Dim px As Integer = MapLeft + (XIndex - 1) * TileSize
        ' MapTop plus row times 80, minus 3, is the tile's last three pixel rows: row 2 gives 180
        ' plus 160 minus 3, which is 337.
        Dim py As Integer = MapTop + YIndex * TileSize - 3
        Dim d As Integer

        If highlighted Then
            d = 3
        Else
            d = 0
        End If

        g.DrawImage(Globals.Images.GetImage("タイルライン"), px, py, New Rectangle(0, d, TileSize, 3), GraphicsUnit.Pixel)

    End Sub
    ''' <summary>
    ''' 毎ターンの維持費: 3 funds for each unit the kingdom keeps.
    ''' </summary>
    Private Function GetConsumption() As Integer
        ' Used both for the upkeep shown in the status panel and for the amount NextTurn must pay,
        ' so changing it changes both.
        Return Globals.Party.GetAdventurerCount() * 3
    End Function
    ''' <summary>
    ''' Repaints the kingdom panel: it restores the 300 by 122 background block at (62, 52), then
    ''' writes date, population, food, funds, resources, slots and units in right-aligned value
    ''' boxes and left-aligned total boxes.
    ''' </summary>
    Private Sub DrawKingdomStatus(ByRef g As Graphics)

        Dim FT As Font
        Dim SR As SolidBrush
        Dim SR2 As SolidBrush

        FT = New Font("MS UI Gothic", 14)
        SR = New SolidBrush(Color.White)
        SR2 = New SolidBrush(Color.Red)

        Dim upkeep As Integer
        Dim foodYield As Integer
        Dim resourceYield As Integer
        Dim fundsYield As Integer

        Dim sfRT As StringFormat
        sfRT = New StringFormat()
        sfRT.Alignment = StringAlignment.Far
        sfRT.LineAlignment = StringAlignment.Near
        Dim sfLT As StringFormat
        sfLT = New StringFormat()
        sfLT.Alignment = StringAlignment.Near
        sfLT.LineAlignment = StringAlignment.Near

        '値取得

        upkeep = 0
        foodYield = 0
        resourceYield = 0
        fundsYield = 0

        Globals.World.AddCellYields(foodYield, resourceYield, fundsYield)

        '背景描画

        g.DrawImage(Globals.Images.GetImage("王国風景"), 62, 52, New Rectangle(62, 52, 300, 122), GraphicsUnit.Pixel)

        '描画

        g.DrawString(CStr(Globals.Economy.GetYear()), FT, SR, New RectangleF(170, 52, 38, 32), sfRT)
        g.DrawString(CStr(Globals.Economy.GetMonth()), FT, SR, New RectangleF(220, 52, 35, 32), sfRT)
        g.DrawString(CStr(Globals.Economy.Population), FT, SR, New RectangleF(62, 76, 36, 19), sfRT)
        ' Shows the threshold for the next population level, Population plus 1, next to the
        ' current population.
        g.DrawString(CStr(Globals.Economy.GetLevelThreshold(Globals.Economy.Population + 1)), FT, SR, New RectangleF(110, 76, 65, 19), sfLT)
        g.DrawString(foodYield.ToString, FT, SR, New RectangleF(226, 76, 45, 19), sfRT)
        g.DrawString(CStr(Globals.Economy.Food), FT, SR, New RectangleF(280, 76, 64, 65), sfLT)
        g.DrawString(fundsYield.ToString, FT, SR, New RectangleF(62, 101, 45, 19), sfRT)
        g.DrawString(CStr(Globals.Economy.Funds), FT, SR, New RectangleF(114, 101, 65, 19), sfLT)
        ' Upkeep is three funds per unit, so 5 units give 15.
        upkeep = GetConsumption()
        ' Upkeep is drawn in red when it is above the funds yield: 15 against a yield of 12 is
        ' red, and 12 against 12 stays white.
        If upkeep > fundsYield Then
            g.DrawString(upkeep.ToString, FT, SR2, New RectangleF(226, 101, 66, 19), sfRT)
        Else
            g.DrawString(upkeep.ToString, FT, SR, New RectangleF(226, 101, 66, 19), sfRT)
        End If
        g.DrawString(resourceYield.ToString, FT, SR, New RectangleF(62, 126, 45, 19), sfRT)
        g.DrawString(CStr(Globals.Economy.Resources), FT, SR, New RectangleF(114, 126, 65, 19), sfLT)
        ' Free build slots are BuildSlots minus the cells counted as buildings: 4 slots with 1
        ' building shows 3 beside 4.
        g.DrawString(CStr(Globals.Economy.BuildSlots - Globals.World.CountBuildingCells()), FT, SR, New RectangleF(226, 126, 42, 19), sfRT)
        g.DrawString(CStr(Globals.Economy.BuildSlots), FT, SR, New RectangleF(282, 126, 58, 19), sfLT)
        ' Idle units are all units minus cells with a pending assignment: 3 units with 2 exploring
        ' shows 1 beside 3.
        g.DrawString(CStr(Globals.Party.GetAdventurerCount() - Globals.World.CountPendingCells()), FT, SR, New RectangleF(62, 152, 45, 18), sfRT)
        g.DrawString(CStr(Globals.Party.GetAdventurerCount()), FT, SR, New RectangleF(116, 152, 59, 18), sfLT)
        ' Free crafting slots are CraftSlots minus the current crafting count.
        g.DrawString(CStr(Globals.Economy.CraftSlots - Globals.Party.GetCraftingCount()), FT, SR, New RectangleF(247, 152, 22, 18), sfRT)
        g.DrawString(CStr(Globals.Economy.CraftSlots), FT, SR, New RectangleF(283, 152, 57, 18), sfLT)

        ' Both brushes and both formats are disposed, including the red brush that was not used
        ' this time.
        FT.Dispose()
        SR.Dispose()
        SR2.Dispose()
        sfRT.Dispose()
        sfLT.Dispose()

    End Sub
    ''' <summary>
    ''' Repaints the 180 by 20 area-name box at (600, 125) with the name of currentArea, so callers
    ''' must set currentArea before calling it.
    ''' </summary>
    Private Sub DrawAreaName(ByRef g As Graphics)

        Dim FT As Font
        Dim SR As SolidBrush
        Dim sf As StringFormat
        Dim BoxRect As Rectangle
        Dim rcf As RectangleF

        sf = New StringFormat()
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center
        FT = New Font("MS UI Gothic", 14)
        SR = New SolidBrush(Color.White)

        BoxRect = New Rectangle(600, 125, 180, 20)
        g.DrawImage(Globals.Images.GetImage("王国風景"), 600, 125, BoxRect, GraphicsUnit.Pixel)
        rcf = BoxRect
        ' The name is the tile description followed by the terrain name, the same string the
        ' constructor gives each minimap entry.
        g.DrawString(Globals.World.GetTileDescription(currentArea) + Globals.World.GetTerrainName(currentArea), FT, SR, rcf, sf)

        FT.Dispose()
        SR.Dispose()
        sf.Dispose()

    End Sub
    ''' <summary>
    ''' Writes s centred in the 150 by 25 box at (890, 120), directly under the 150 by 100 minimap
    ''' at (890, 20). An empty s leaves the box blank.
    ''' </summary>
    Private Sub DrawMinimapName(ByRef g As Graphics, s As String)

        Dim FT As Font
        Dim SR As SolidBrush
        Dim sf As StringFormat
        Dim BoxRect As Rectangle
        Dim rcf As RectangleF

        sf = New StringFormat()
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center
        FT = New Font("MS UI Gothic", 14)
        SR = New SolidBrush(Color.White)

        ' The background is restored first so an earlier, longer name does not show through.
        BoxRect = New Rectangle(890, 120, 150, 25)
        g.DrawImage(Globals.Images.GetImage("王国風景"), 890, 120, BoxRect, GraphicsUnit.Pixel)

        rcf = BoxRect
        g.DrawString(s, FT, SR, rcf, sf)

        FT.Dispose()
        SR.Dispose()
        sf.Dispose()

    End Sub
    ''' <summary>
    ''' Draws the research bar at (10, 190) in three layers: the base, then a "next" layer up to the
    ''' percentage expected after one more turn, then a "now" layer up to the current progress. The
    ''' text with the tech name and turns left goes on top.
    ''' </summary>
    Private Sub DrawTechProgress(ByRef g As Graphics)

        '背景

        g.DrawImage(Globals.Images.GetImage("技術バーbase"), 10, 190, New Rectangle(0, 0, 350, 30), GraphicsUnit.Pixel)

        '描画

        Dim techId As Integer
        Dim sr As SolidBrush
        Dim ft As Font
        Dim rcf As RectangleF = Nothing
        Dim sf As StringFormat
        Dim s As String

        ' 0 means no tech is queued: the text ends in "選択なし" and only the base layer is drawn.
        techId = Globals.World.GetFirstQueuedTech()

        s = "技術:"

        If techId = 0 Then
            s += "選択なし"
        Else

            'パーセント描画

            Dim cost As Integer
            Dim progress As Integer
            Dim nextPercent As Integer
            Dim perTurn As Integer

            ' Slot10 holds the progress reached and Slot3 the total cost.
            progress = Globals.World.GetTechEffect(techId, LimitedSession.LimitedField.Slot10)
            cost = Globals.World.GetTechEffect(techId, LimitedSession.LimitedField.Slot3)
            perTurn = Globals.Economy.Population
            ' Progress per turn is taken to be the population. With progress 40, cost 100 and
            ' population 10, (40 + 10) / 100 gives 50 percent, which Fix keeps as 50.
            nextPercent = CInt(Fix((progress + perTurn) / cost * 100.0))
            ' A projection above the cost is capped at 100 percent, so the "next" layer never runs
            ' past the bar's 350 pixels: 95 plus 10 of 100 gives 105, then 100.
            If nextPercent > 100 Then
                nextPercent = 100
            End If

            ' With 50 percent the "next" layer covers 175 of the 350 pixels.
            If nextPercent > 0 Then

                g.DrawImage(Globals.Images.GetImage("技術バーnext"), 10, 190, New Rectangle(0, 0, CInt(350.0 * (nextPercent / 100.0)), 30), GraphicsUnit.Pixel)

            End If

            If progress > 0 Then

                ' The "now" layer is drawn last, so it covers the start of the "next" layer. With
                ' 40 of 100 it covers 140 pixels.
                g.DrawImage(Globals.Images.GetImage("技術バーnow"), 10, 190, New Rectangle(0, 0, CInt(350.0 * (progress / cost)), 30), GraphicsUnit.Pixel)

            End If

            ' Turns left round up: 60 remaining at 10 per turn gives 6, and 61 remaining gives 7.
            s = s + Globals.World.GetTechName(techId) + " (" + CStr(Math.Ceiling((cost - progress) / perTurn)) + "turn)"

        End If

        ft = New Font("MS UI Gothic", 14)
        sr = New SolidBrush(Color.Orange)
        sf = New StringFormat()
        sf.Alignment = StringAlignment.Near
        sf.LineAlignment = StringAlignment.Center

        ' The text starts 10 pixels right of the bar's left edge and is vertically centred in its
        ' 30-pixel height.
        rcf.Location = New PointF(20, 190)
        rcf.Size = New Size(330, 30)
        g.DrawString(s, ft, sr, rcf, sf)
        sf.Dispose()
        sr.Dispose()
        ft.Dispose()

    End Sub
    ''' <summary>
    ''' Rebuilds area bitmap cls: it copies the scenery under the map from the background, then
    ''' draws all 40 tiles. Only the bitmap changes, so callers must copy it onto Disp's image and
    ''' refresh Disp for the change to show.
    ''' </summary>
    Public Sub RenderArea(cls As Integer)
        Dim pAreaNow As Graphics
        Dim sDIndexX As Integer
        Dim sDIndexY As Integer

        ' cls indexes areaBitmaps, which holds 21 bitmaps (indexes 0 to 20); the callers shown
        ' pass 1 to 20.
        pAreaNow = Graphics.FromImage(Me.areaBitmaps(cls))

        'Area地形マップを描画

        pAreaNow.DrawImage(Globals.Images.GetImage("王国風景"), 0, 0, New Rectangle(MapLeft, MapTop, MapWidth, MapHeight), GraphicsUnit.Pixel)

        ' Row 1 to 5 and column 1 to 8 match the one-based indexes that DrawTile turns into pixel
        ' offsets.
        For sDIndexY = 1 To 5
            For sDIndexX = 1 To 8

                DrawTile(pAreaNow, cls, sDIndexY, sDIndexX)

            Next sDIndexX
        Next sDIndexY

        pAreaNow.Dispose()

    End Sub
    ''' <summary>
    ''' Paints the tech bar, kingdom panel and area name onto Disp's image, then shows, enables and
    ''' raises Disp. It does not copy any area bitmap onto the image; GenerateMap and the handlers
    ''' do that.
    ''' </summary>
    Public Sub RefreshDisplay()
        Dim pAreaNow As Graphics

        ' The area name comes from currentArea, so calling this after GenerateMap shows the name
        ' of area 1.
        pAreaNow = Graphics.FromImage(Me.Disp.Image)

        Me.DrawTechProgress(pAreaNow)

        'テクスト描画

        Me.DrawKingdomStatus(pAreaNow)
        Me.DrawAreaName(pAreaNow)

        pAreaNow.Dispose()

        ' Visible and Enabled both have to be true for the input handlers to act.
        With Me.Disp
            .Visible = True
            .Enabled = True
            .BringToFront()
        End With

    End Sub
    ''' <summary>
    ''' Renders all 20 area bitmaps and sets each minimap entry's visibility from IsTileRevealed. It
    ''' then shows area 1 with the tech bar and empties both report controls. The kingdom panel and
    ''' area name are left to RefreshDisplay.
    ''' </summary>
    Public Sub GenerateMap()
        Dim pAreaNow As Graphics

        'マップ画面描画

        For p1 As Integer = 1 To 20

            ' Each area is rendered before its minimap entry is updated, so any area the minimap
            ' can select already has a bitmap.
            Me.RenderArea(p1)
            Me.cMap.SetEntryShown(p1, Globals.World.IsTileRevealed(p1))

        Next p1

        ' RenderEntries runs once, after all 20 visibility flags are set.
        Me.cMap.RenderEntries()

        'エリア初期化

        currentArea = 1

        ' Only the map and tech bar are drawn here, and Disp is not refreshed; the screen may
        ' still be hidden at this point.
        pAreaNow = Graphics.FromImage(Me.Disp.Image)
        pAreaNow.DrawImage(areaBitmaps(Me.currentArea), MapLeft, MapTop, New Rectangle(0, 0, MapWidth, MapHeight), GraphicsUnit.Pixel)

        Me.DrawTechProgress(pAreaNow)
        pAreaNow.Dispose()

        ' Both report controls start empty, so the first turn's report does not follow old text.
        Me.txLog.ResetPage()
        Me.txReport.ResetPage()

    End Sub
    ''' <summary>
    ''' Builds the screen on owner: a work bitmap the size of the "王国風景" background with the
    ''' background drawn into it, a hidden and disabled PictureBox that fills owner, 21 area
    ''' bitmaps, the minimap with 20 hidden entries, and the buttons and report controls placed on
    ''' Disp. Each step is logged when Globals.IsReady is true.
    ''' </summary>
    Public Sub New(ByRef owner As Form)

        Dim BackSize As Size
        Dim WorkBmp As Bitmap
        Dim pAreaNow As Graphics

        '【処理】

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "画像Size取得")

        ' Every other size comes from this background: the work bitmap, and through it the
        ' coordinates that the restore routines copy back.
        BackSize = Globals.Images.GetImageSize("王国風景")

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "MainBitmap作成")

        ' The background is drawn into WorkBmp before WorkBmp is given to Disp and before any
        ' control receives Disp.Image.
        WorkBmp = New Bitmap(BackSize.Width, BackSize.Height)

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "画像のResolution処理")

        ' The area bitmaps copy this resolution, so GDI+ does not rescale them when they are drawn
        ' onto Disp's image.
        WorkBmp.SetResolution(96.012F, 96.012F)

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Graphics作成")

        pAreaNow = Graphics.FromImage(WorkBmp)

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Main画面Draw")

        pAreaNow.DrawImage(Globals.Images.GetImage("王国風景"), 0, 0, New Rectangle(0, 0, BackSize.Width, BackSize.Height), GraphicsUnit.Pixel)

        pAreaNow.Dispose()

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Disp作成")

        ' Disp stays hidden and disabled until RefreshDisplay runs, so input handlers ignore it
        ' until then.
        Me.Disp = New PictureBox()
        With Me.Disp
            .Location = New Point(0, 0)
            ' Disp takes owner's Width and Height at construction time and is not resized
            ' afterwards.
            .Size = New Size(owner.Width, owner.Height)
            .Image = WorkBmp
            .Visible = False
            .Enabled = False
        End With

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Disp登録")

        owner.Controls.Add(Me.Disp)

        ' Creates 21 bitmaps, indexes 0 to 20, each the size of the map region; RenderArea fills
        ' them later.
        For ip As Integer = 0 To 20

            If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Area作成" & CStr(ip))

            areaBitmaps(ip) = New Bitmap(MapWidth, MapHeight)

            If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "AreaのResolution処理" & CStr(ip))

            ' Each area bitmap takes Disp's resolution, so blits between them copy pixels one to
            ' one.
            areaBitmaps(ip).SetResolution(Me.Disp.Image.HorizontalResolution, Me.Disp.Image.VerticalResolution)

        Next

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Map作成")

        ' The minimap covers 150 by 100 at (890, 20) and draws with its base, mask and move
        ' images.
        Me.cMap = New MapView(Me.Disp, 890, 20, 150, 100, "ミニマップbase", "ミニマップmask", "ミニマップmove")

        With Me.cMap

            For p1 As Integer = 1 To 20

                If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "マップ登録" & CStr(p1))

                ' Every entry starts hidden (False); GenerateMap and newly found areas in NextTurn
                ' make entries visible.
                .AddEntry(p1, Globals.World.GetTileDescription(p1) + Globals.World.GetTerrainName(p1), Globals.World.GetTileCategory(p1), False)

            Next p1

        End With

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール作成(Tech)")

        ' The seven square buttons sit in one row at y 230, 55 pixels apart: x 10, 65, 120, 175,
        ' 230, 285 and 340.
        Me.cmdTech = New GraphicalButton(New Point(10, 230), New Size(MenuButtonSize, MenuButtonSize), GraphicalButton.DisplayMode.PixelMask)
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール作成(Unit)")

        Me.cmdUnit = New GraphicalButton(New Point(65, 230), New Size(MenuButtonSize, MenuButtonSize), GraphicalButton.DisplayMode.PixelMask)
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール作成(Item)")

        Me.cmdItem = New GraphicalButton(New Point(120, 230), New Size(MenuButtonSize, MenuButtonSize), GraphicalButton.DisplayMode.PixelMask)
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール作成(Organize)")

        Me.cmdOrganize = New GraphicalButton(New Point(175, 230), New Size(MenuButtonSize, MenuButtonSize), GraphicalButton.DisplayMode.PixelMask)
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール作成(Save)")

        Me.cmdSave = New GraphicalButton(New Point(230, 230), New Size(MenuButtonSize, MenuButtonSize), GraphicalButton.DisplayMode.PixelMask)
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール作成(Load)")

        Me.cmdLoad = New GraphicalButton(New Point(285, 230), New Size(MenuButtonSize, MenuButtonSize), GraphicalButton.DisplayMode.PixelMask)
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール作成(System)")

        Me.cmdSystem = New GraphicalButton(New Point(340, 230), New Size(MenuButtonSize, MenuButtonSize), GraphicalButton.DisplayMode.PixelMask)
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール作成(NextTurn)")

        ' The next-turn button is a 150 by 40 animated button under the menu row, and its Pressed
        ' event runs NextTurn.
        Me.cmdNextTurn = New GraphicalButton(New Point(120, 300), New Size(150, 40), GraphicalButton.DisplayMode.Animated)

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール作成(Log)")

        ' The log and report occupy the same 350 by 216 rectangle at (10, 360).
        Me.txLog = New GraphicalReportControl(New Point(10, 360), New Size(350, 216), GraphicalReportControl.ReportMode.Paged)
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール作成(Report)")

        ' The report starts hidden; NextTurn swaps it with the log for the length of a turn.
        Me.txReport = New GraphicalReportControl(New Point(10, 360), New Size(350, 216), GraphicalReportControl.ReportMode.Scrolling)

        'コントロール登録(Log)
        With Me.txLog
            ' Each control gets Disp's image, which already holds the background.
            .RenderImage(Me.Disp.Image)
        End With
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール登録(Log)")

        Me.Disp.Controls.Add(Me.txLog)

        'コントロール登録(Report)
        With Me.txReport
            .RenderImage(Me.Disp.Image)
            .Visible = False
        End With
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール登録(Report)")

        Me.Disp.Controls.Add(Me.txReport)

        'コントロール登録(NextTurn)
        With Me.cmdNextTurn
            ' The fade frames are built from Disp's image and the "NextTurn" image.
            .BuildFadeFrames(Me.Disp.Image, Globals.Images.GetImage("NextTurn"), 6, 70, Globals.IsReady)
            .Visible = True
            .Enabled = True
        End With
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール登録(NextTurn)")

        Me.Disp.Controls.Add(Me.cmdNextTurn)

        'コントロール登録(Tech)
        With Me.cmdTech
            ' All menu buttons use the same base and hover sheets and differ only in these two
            ' numbers: Tech 0,0; Unit 0,1; Item 0,2; Organize 0,3; System 1,0; Load 1,1; Save 1,2.
            .SetImagePair(Me.Disp.Image, Globals.Images.GetImage("メニュbase"), Globals.Images.GetImage("メニュover"), MenuButtonSize, MenuButtonSize, 0, 0, "")
            .Visible = True
            .Enabled = True
        End With
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール登録(Tech)")

        Me.Disp.Controls.Add(Me.cmdTech)

        'コントロール登録(Unit)
        With Me.cmdUnit
            .SetImagePair(Me.Disp.Image, Globals.Images.GetImage("メニュbase"), Globals.Images.GetImage("メニュover"), MenuButtonSize, MenuButtonSize, 0, 1, "")
            .Visible = True
            .Enabled = True
        End With
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール登録(Unit)")

        Me.Disp.Controls.Add(Me.cmdUnit)

        'コントロール登録(Item)
        With Me.cmdItem
            .SetImagePair(Me.Disp.Image, Globals.Images.GetImage("メニュbase"), Globals.Images.GetImage("メニュover"), MenuButtonSize, MenuButtonSize, 0, 2, "")
            .Visible = True
            .Enabled = True
        End With
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール登録(Item)")

        Me.Disp.Controls.Add(Me.cmdItem)

        'コントロール登録(Organize)
        With Me.cmdOrganize
            .SetImagePair(Me.Disp.Image, Globals.Images.GetImage("メニュbase"), Globals.Images.GetImage("メニュover"), MenuButtonSize, MenuButtonSize, 0, 3, "")
            .Visible = True
            .Enabled = True
        End With
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール登録(Organize)")

        Me.Disp.Controls.Add(Me.cmdOrganize)

        'コントロール登録(Save)
        With Me.cmdSave
            .SetImagePair(Me.Disp.Image, Globals.Images.GetImage("メニュbase"), Globals.Images.GetImage("メニュover"), MenuButtonSize, MenuButtonSize, 1, 2, "")
            .Visible = True
            .Enabled = True
        End With
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール登録(Save)")

        Me.Disp.Controls.Add(Me.cmdSave)

        'コントロール登録(Load)
        With Me.cmdLoad
            .SetImagePair(Me.Disp.Image, Globals.Images.GetImage("メニュbase"), Globals.Images.GetImage("メニュover"), MenuButtonSize, MenuButtonSize, 1, 1, "")
            .Visible = True
            .Enabled = True
        End With
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール登録(Load)")

        Me.Disp.Controls.Add(Me.cmdLoad)

        'コントロール登録(System)
        With Me.cmdSystem
            .SetImagePair(Me.Disp.Image, Globals.Images.GetImage("メニュbase"), Globals.Images.GetImage("メニュover"), MenuButtonSize, MenuButtonSize, 1, 0, "")
            .Visible = True
            .Enabled = True
        End With
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール登録(System)")

        Me.Disp.Controls.Add(Me.cmdSystem)

    End Sub
    ''' <summary>
    ''' Tracks the tile under the mouse. Entering a new tile restores the previous tile's line,
    ''' highlights the new one and writes its state. Leaving the map restores the old tile and
    ''' resets the hover to 0.
    ''' </summary>
    Private Sub DispMouseMove(sender As Object, e As MouseEventArgs) Handles Disp.MouseMove
        Dim ThisMap As Graphics

        ThisMap = Graphics.FromImage(Me.Disp.Image)

        ' Only points inside the 640 by 400 map rectangle count; x 1040 or y 580 are already
        ' outside.
        If e.X >= MapLeft AndAlso e.X < MapLeft + MapWidth AndAlso e.Y >= MapTop AndAlso e.Y < MapTop + MapHeight Then

            Dim col As Integer
            ' Integer division turns pixels into one-based tiles: (570, 300) gives column (170 \
            ' 80) + 1 = 3 and row (120 \ 80) + 1 = 2.
            Dim row As Integer = (e.Y - MapTop) \ TileSize + 1
            col = (e.X - MapLeft) \ TileSize + 1

            ' Moving within the same tile does nothing, so the sound and redraw happen once per
            ' tile change. The Graphics is disposed here because Exit Sub skips the Dispose at the
            ' end.
            If row = hoverTileRow AndAlso col = hoverTileCol Then ThisMap.Dispose() : Exit Sub

            ' 0 means no tile was hovered before, so there is no old highlight to restore.
            If hoverTileRow <> 0 AndAlso hoverTileCol <> 0 Then
                DrawTileLine(ThisMap, hoverTileRow, hoverTileCol, False)
                ClearTileStatus(ThisMap)
            End If

            ' The new highlight and status are drawn after the old ones are restored, so the
            ' status strip ends with the new tile's text.
            DrawTileLine(ThisMap, row, col, True)
            DrawTileStatus(ThisMap, row, col)

            Globals.Sounds.Play("mousemove")

            hoverTileRow = row
            hoverTileCol = col

            Me.Disp.Refresh()

        Else

            ' The restore and refresh happen only once, on the first move off the map; later moves
            ' find the hover already at 0.
            If hoverTileRow > 0 AndAlso hoverTileCol > 0 Then
                DrawTileLine(ThisMap, hoverTileRow, hoverTileCol, False)
                ClearTileStatus(ThisMap)
                Me.Disp.Refresh()
            End If

            ' Resetting to 0 makes DispMouseUp ignore clicks made off the map.
            hoverTileRow = 0
            hoverTileCol = 0

        End If

        ThisMap.Dispose()

    End Sub
    ''' <summary>
    ''' Switches the shown area: it sets currentArea, writes the new area name and copies the cached
    ''' bitmap onto the map region. The bitmap is not re-rendered here, because NextTurn and
    ''' DispMouseUp keep the area bitmaps up to date.
    ''' </summary>
    Private Sub MapAreaClick(nxArea As Integer) Handles cMap.AreaClicked

        'Area変化

        Dim wdGraphics As Graphics

        wdGraphics = Graphics.FromImage(Disp.Image)
        ' currentArea is set before DrawAreaName, which reads it.
        currentArea = nxArea
        Me.DrawAreaName(wdGraphics)
        wdGraphics.DrawImage(areaBitmaps(nxArea), MapLeft, MapTop, New Rectangle(0, 0, MapWidth, MapHeight), GraphicsUnit.Pixel)
        wdGraphics.Dispose()
        Me.Disp.Refresh()

    End Sub
    ''' <summary>
    ''' The minimap reports that the mouse is over no area, and the name box is cleared.
    ''' </summary>
    Private Sub MapBackgroundHover() Handles cMap.BackgroundHovered
        Dim wdGraphics As Graphics = Graphics.FromImage(Disp.Image)
        Me.DrawMinimapName(wdGraphics, "")
        wdGraphics.Dispose()
        Me.Disp.Refresh()
    End Sub
    ''' <summary>
    ''' Writes the hovered minimap area's name into the box under the minimap.
    ''' </summary>
    Private Sub MapAreaHover(AreaName As String) Handles cMap.AreaHovered
        Dim wdGraphics As Graphics = Graphics.FromImage(Disp.Image)
        Me.DrawMinimapName(wdGraphics, AreaName)
        wdGraphics.Dispose()
        Me.Disp.Refresh()
    End Sub
    ''' <summary>
    ''' RefStr is not used; the button press only hands control to the TechPicked handler.
    ''' </summary>
    Private Sub DispTech(RefStr As String) Handles cmdTech.MessageRaised

        If Me.Disp.Visible = False OrElse Me.Disp.Enabled = False Then Exit Sub

        ' Disp is disabled before the event is raised, so the event's handler runs with this
        ' screen's input locked.
        Disp.Enabled = False
        RaiseEvent TechPicked()

    End Sub
    Private Sub DispRecruitment(RefStr As String) Handles cmdUnit.MessageRaised

        If Disp.Visible = False OrElse Disp.Enabled = False Then Exit Sub

        ' Recruiting needs a population above 1.
        If Globals.Economy.Population > 1 Then

            Dim locFrame As UnitShopDialog
            Dim locGraphics As Graphics
            Dim locPoint As Point = Me.Disp.PointToScreen(Me.Disp.Bounds.Location)
            Dim locSize As New Size(800, 560)

            ' The 800 by 560 dialog is centred on the main form's client area from Disp's screen
            ' position: a 1024 by 768 client puts it 112 pixels right and 104 pixels down.
            locFrame = New UnitShopDialog(New Point(CInt(locPoint.X + (Globals.MainForm.ClientSize.Width - locSize.Width) / 2), CInt(locPoint.Y + (Globals.MainForm.ClientSize.Height - locSize.Height) / 2)), locSize, "募兵")
            locFrame.ShowDialog()
            locFrame.Dispose()

            ' After the dialog closes, the kingdom panel is redrawn so it shows the current unit
            ' counts and funds.
            locGraphics = Graphics.FromImage(Disp.Image)
            DrawKingdomStatus(locGraphics)
            locGraphics.Dispose()

        Else
            ShowMessage("", False)
        End If

    End Sub
    ''' <summary>
    ''' Shows a modal message and returns True only when the form closes with OK. The 480 by 320
    ''' backdrop is either a darkened copy of the screen under the message or one of the "メッセージ画面"
    ''' images.
    ''' </summary>
    Private Function ShowMessage(msg As String, Optional ask As Boolean = False) As Boolean
        Dim workBmp As Bitmap
        Dim backBmp As Bitmap
        Dim frm As MessageForm
        Dim g As Graphics
        Dim ret As Boolean
        ' The "messageform" setting is read each time, so a change takes effect with the next
        ' message.
        Dim style As Integer = CInt(Globals.Settings("messageform"))

        workBmp = New Bitmap(480, 320)
        g = Graphics.FromImage(workBmp)

        Dim scrPoint As Point
        Dim parts() As String

        ' Any style outside 1 to 5, including 0, uses the darkened screen capture; 1 to 5 picks
        ' "メッセージ画面1" to "メッセージ画面5".
        If style < 1 OrElse style > 5 Then
            backBmp = Helpers.CaptureControl(Me.Disp)
            ' The capture is cut at (288, 137), the same offset the form is placed at below, so
            ' the dimmed copy lines up with what lies beneath the message.
            Helpers.ApplyAlphaMatrix(backBmp, workBmp, New Point(288, 137), New Size(480, 320), Color.Black, 50)
            Helpers.DrawBorder(g, workBmp.Width, workBmp.Height, 1, Color.Gold)
            backBmp.Dispose()
        Else
            ' The style image is drawn at full size over the whole 480 by 320 bitmap.
            g.DrawImage(Globals.Images.GetImage("メッセージ画面" & CStr(style)), 0, 0, New Rectangle(0, 0, 480, 320), GraphicsUnit.Pixel)
        End If

        g.Dispose()

        scrPoint = Me.Disp.PointToScreen(Me.Disp.Bounds.Location)
        ' The form is placed at Disp's screen position plus 288 by 137.
        frm = New MessageForm(New Point(288 + scrPoint.X, 137 + scrPoint.Y), workBmp, "はい", "いいえ")

        ' A message holding a NUL character is split into parts and shown as lines, and parts 0 to
        ' 3 are read, so such a message needs at least three NULs. A NUL at index 0 does not count
        ' because the test is greater than 0.
        If msg.IndexOf(vbNullChar) > 0 Then
            parts = msg.Split(ControlChars.NullChar)
            frm.ShowLines(parts(0), 70, parts(1), parts(2), parts(3))
        Else
            ' ask is passed on to the form; callers use the returned value as a yes or no answer
            ' only when ask is True.
            frm.ShowTextInput(msg, ask, False, 10)
        End If

        ' Any result other than OK, including closing the form, returns False.
        If frm.ShowDialog() = DialogResult.OK Then
            ret = True
        Else
            ret = False
        End If

        frm.Dispose()
        workBmp.Dispose()

        Return ret

    End Function
    ''' <summary>
    ''' Opens the production dialog when a crafting slot is free. Otherwise it shows a message,
    ''' listing the current crafting jobs when there are any.
    ''' </summary>
    Private Sub DispCreate(RefStr As String) Handles cmdItem.MessageRaised

        If Me.Disp.Visible = False Then Exit Sub

        Dim Frame As ProductionDialog
        Dim pGraphics As Graphics
        Dim p1point As Point
        Dim s1size As Size
        Dim Num As String

        ' A free slot means CraftSlots is strictly greater than the jobs in progress: 2 slots with
        ' 2 jobs shows the message.
        If Globals.Economy.CraftSlots > Globals.Party.GetCraftingCount() Then

            p1point = Me.Disp.PointToScreen(Me.Disp.Bounds.Location)
            s1size = New Size(800, 560)
            Frame = New ProductionDialog(New Point(CInt(p1point.X + (Globals.MainForm.ClientSize.Width - s1size.Width) / 2), CInt(p1point.Y + (Globals.MainForm.ClientSize.Height - s1size.Height) / 2)), s1size, "作成")

            Frame.ShowDialog()
            Frame.Close()

            pGraphics = Graphics.FromImage(Disp.Image)

            Me.DrawKingdomStatus(pGraphics)
            pGraphics.Dispose()

        Else

            Num = ""
            ' With no crafting in progress, the extra line after the message stays empty.
            If Globals.Party.GetCraftingCount() > 0 Then
                Num = Globals.Party.DescribeCrafting()
            End If
            ShowMessage("アイテム作成枠がありません" & vbCrLf & Num, False)

        End If

    End Sub
    ''' <summary>
    ''' Acts on the hovered tile according to its state: explore (1), build (3) or demolish (5)
    ''' through dialogs, or show a message for the other states. Only when one of those dialogs
    ''' succeeds are the current area and the kingdom panel redrawn.
    ''' </summary>
    Private Sub DispMouseUp(sender As Object, e As MouseEventArgs) Handles Disp.MouseUp

        ' Clicks are ignored while the screen is hidden or locked, and also when no tile is
        ' hovered.
        If Me.Disp.Visible = False OrElse Me.Disp.Enabled = False Then Exit Sub

        'マウスがタイルの上にあるならば

        If Me.hoverTileRow = 0 OrElse Me.hoverTileCol = 0 Then Exit Sub

        ' Pending window messages are processed before the tile's state is read and a dialog
        ' opens.
        Application.DoEvents()

        Dim iTipType As Integer 'タイルの探索状況
        Dim s As String
        Dim iTipItem As Integer = 0 'タイルの改善
        s = ""

        ' The Delay state is read once, before any dialog runs, so the branch follows the state at
        ' the time of the click.
        iTipType = Globals.World.GetCellBonus(currentArea, hoverTileRow, hoverTileCol, StatusRecord.StatusField.Delay)

        Dim pGraphics As Graphics
        Dim Act As Boolean = False

        Select Case iTipType

            Case 0 '未探索

                ShowMessage("まだ未探索のタイルです", False)

            Case 1 '探索可能

                ' Exploring needs an idle unit: 3 units with 3 pending assignments shows the
                ' message instead of the dialog.
                If Globals.Party.GetAdventurerCount() > Globals.World.CountPendingCells() Then

                    Dim p1point As Point = Me.Disp.PointToScreen(Me.Disp.Bounds.Location)
                    Dim s1size As New Size(800, 560)
                    Dim fr As ExplorationPanel
                    fr = New ExplorationPanel(New Point(CInt(p1point.X + (Globals.MainForm.ClientSize.Width - s1size.Width) / 2), CInt(p1point.Y + (Globals.MainForm.ClientSize.Height - s1size.Height) / 2)), s1size, "探索")

                    If fr.ShowDialog = DialogResult.OK Then
                        ' On OK, the chosen unit is assigned to this cell and its stamina is
                        ' reset; both calls use the dialog's selected unit id.
                        Globals.World.MarkCellAssigned(currentArea, hoverTileRow, hoverTileCol, fr.GetSelectedUnitId())
                        Globals.Party.ResetAdventurerStamina(fr.GetSelectedUnitId())
                        Act = True
                    End If

                    fr.Dispose()

                Else
                    ShowMessage("資源力が足りません", False)
                End If

            Case 2 '探索中

                ShowMessage("まだ探索中です", False)

            Case 3 '改善建設

                ' Building needs a free build slot: 4 slots with 4 building cells shows the limit
                ' message.
                If Globals.Economy.BuildSlots > Globals.World.CountBuildingCells() Then

                    ' The tile's terrain (its Shield field) must allow a building before the build
                    ' dialog opens.
                    If Globals.World.CanBuildAnywhere(Globals.World.GetCellBonus(currentArea, hoverTileRow, hoverTileCol, StatusRecord.StatusField.Shield)) Then

                        Dim p1point As Point = Me.Disp.PointToScreen(Me.Disp.Bounds.Location)
                        Dim s1size As New Size(800, 560)
                        Dim fr As BuildPanel
                        ' The dialog receives the area and tile, and an OK result alone marks the
                        ' map for redraw.
                        fr = New BuildPanel(New Point(CInt(p1point.X + (Globals.MainForm.ClientSize.Width - s1size.Width) / 2), CInt(p1point.Y + (Globals.MainForm.ClientSize.Height - s1size.Height) / 2)), s1size, currentArea, hoverTileRow, hoverTileCol)

                        If fr.ShowDialog = DialogResult.OK Then
                            Act = True
                        End If

                        fr.Dispose()

                    Else
                        ShowMessage("建物と資源がマッチしません", False)
                    End If

                Else
                    ShowMessage("建物管理可能数を超えます", False)
                End If

            Case 4 '建設中

                ' The Ammo field holds the building's id, used here only to look up its name.
                iTipItem = Globals.World.GetCellBonus(currentArea, hoverTileRow, hoverTileCol, StatusRecord.StatusField.Ammo)
                s = Globals.World.GetBuildingName(iTipItem)
                ShowMessage(s & "を建設しています (" & CStr(Globals.World.GetCellBonus(currentArea, hoverTileRow, hoverTileCol, StatusRecord.StatusField.Cooldown)) & "ヶ月)", False)

            Case 5 '解体

                iTipItem = Globals.World.GetCellBonus(currentArea, hoverTileRow, hoverTileCol, StatusRecord.StatusField.Ammo)
                s = Globals.World.GetBuildingName(iTipItem)
                ' Demolishing goes ahead only when the question is answered with OK.
                If ShowMessage(s & "を解体しますか？", True) Then
                    Globals.World.ClearCellBuilding(currentArea, hoverTileRow, hoverTileCol)
                    Act = True
                End If

            Case 6 '解体不可

                ShowMessage("王都は解体できません", False)

        End Select

        'マップ更新

        If Act Then

            ' Only currentArea is re-rendered, since the clicked tile always belongs to the area
            ' on screen. The bitmap is then copied over the map and the panel is redrawn.
            Call Me.RenderArea(currentArea)

            pGraphics = Graphics.FromImage(Disp.Image)
            pGraphics.DrawImage(areaBitmaps(currentArea), MapLeft, MapTop, New Rectangle(0, 0, MapWidth, MapHeight), GraphicsUnit.Pixel)

            Me.DrawKingdomStatus(pGraphics)

            pGraphics.Dispose()

            Me.Disp.Refresh()

        End If

    End Sub
    ''' <summary>
    ''' Opens the unit equipment screen only when there is an idle unit, the same rule as exploring.
    ''' </summary>
    Private Sub DispOrganize(RefStr As String) Handles cmdOrganize.MessageRaised

        If Me.Disp.Visible = False OrElse Me.Disp.Enabled = False Then Exit Sub

        ' With 2 units and 1 pending assignment the screen opens; with 2 and 2 the message is
        ' shown.
        If Globals.Party.GetAdventurerCount() > Globals.World.CountPendingCells() Then

            Dim Frame As UnitEquipScreen

            Dim p1Point As Point = Me.Disp.PointToScreen(Me.Disp.Bounds.Location)
            Dim p1size As New Size(800, 560)
            Dim p2Point As New Point(CInt(p1Point.X + (Globals.MainForm.ClientSize.Width - p1size.Width) / 2), CInt(p1Point.Y + (Globals.MainForm.ClientSize.Height - p1size.Height) / 2))

            Frame = New UnitEquipScreen(p2Point, p1size)

            If Frame.ShowDialog() = DialogResult.OK Then

            End If

            Frame.Dispose()

        Else
            ShowMessage("所有ユニットが多すぎます", False)
        End If

    End Sub
    ''' <summary>
    ''' Opens the settings dialog. The settings read in this class, "messageform", "battleshow" and
    ''' "autosave", are looked up each time they are used.
    ''' </summary>
    Private Sub DispSystem(RefStr As String) Handles cmdSystem.MessageRaised

        If Me.Disp.Visible = False OrElse Me.Disp.Enabled = False Then Exit Sub

        Dim Frame As SettingsForm
        Dim p1Point As Point = Me.Disp.PointToScreen(Me.Disp.Bounds.Location)
        Dim p1Size As New Size(800, 560)

        Frame = New SettingsForm(New Point(CInt(p1Point.X + (Globals.MainForm.ClientSize.Width - p1Size.Width) / 2), CInt(p1Point.Y + (Globals.MainForm.ClientSize.Height - p1Size.Height) / 2)), p1Size, "閉じる")
        ' Nothing is redrawn after the dialog closes.
        Frame.ShowDialog()
        Frame.Dispose()

    End Sub
    ''' <summary>
    ''' Hands saving to the SaveLoadPicked handler and then locks the screen.
    ''' </summary>
    Private Sub DispSave(RefStr As String) Handles cmdSave.MessageRaised

        If Me.Disp.Visible = False OrElse Me.Disp.Enabled = False Then Exit Sub

        ' The event is raised before Disp is disabled, the reverse of the order in DispTech.
        RaiseEvent SaveLoadPicked("save")
        Disp.Enabled = False

    End Sub
    ''' <summary>
    ''' Same as DispSave, but with the "load" command.
    ''' </summary>
    Private Sub DispLoad(RefStr As String) Handles cmdLoad.MessageRaised

        If Me.Disp.Visible = False OrElse Me.Disp.Enabled = False Then Exit Sub

        RaiseEvent SaveLoadPicked("load")
        Disp.Enabled = False

    End Sub
    ''' <summary>
    ''' Shows one report line and keeps it for the turn's log. Empty strings are dropped, so callers
    ''' can pass results that may be empty, such as the unlock messages, without checking them.
    ''' </summary>
    Private Sub AddReport(RefStr As String)
        ' An empty line is neither shown nor stored.
        If RefStr <> "" Then
            txReport.SetText(RefStr)
            ' The thread pauses for 100 ms for each line, so a turn with 12 report lines spends at
            ' least 1.2 seconds here.
            Thread.Sleep(100)
            sThisTurn = Helpers.AppendLine(sThisTurn, RefStr)
        End If
    End Sub
    ''' <summary>
    ''' Runs one turn: apply yields, pay upkeep, finish research, resolve each pending exploration
    ''' or battle, complete improvements and crafting, offer at most one trade, show the yearly
    ''' ranking and milestone messages, then re-render the flagged areas and hand the report to the
    ''' log. If upkeep cannot be paid, only a message is shown and the turn stops.
    ''' </summary>
    Private Sub NextTurn() Handles cmdNextTurn.Pressed
        Dim foodYield As Integer
        Dim fundsYield As Integer
        Dim resourceYield As Integer
        Dim prizeRank As Integer

        ' The same lock as the other handlers; Disp is disabled below for the whole turn.
        If Me.Disp.Visible = False OrElse Me.Disp.Enabled = False Then Exit Sub

        Dim redrawArea() As Boolean
        Dim wdGraphics As Graphics
        Dim message As String
        Dim returned As Boolean
        Dim colList As Collection
        Dim foundArea As Integer
        Dim eventType As Integer
        Dim techId As Integer
        Dim moveIdx As Integer
        Dim rec As Helpers.SortRecord
        Dim resultCode As Integer
        Dim battle As Combat
        Dim enemy As Unit
        Dim ally As Unit
        Dim p1Point As Point
        Dim lost As Boolean
        Dim townId As Integer
        Dim rate As Double
        Dim itemId As Integer
        Dim price As Integer
        Dim newUnit As Unit
        Dim prizeMsg As String
        Dim prizeItem As Integer
        Dim prizeCount As Integer
        Dim prizeText As String

        ' Raised before any change to the world, so its handlers see the state as it was before
        ' the turn.
        RaiseEvent TurnBegan()

        'ターンリセット

        redrawArea = New Boolean(20) {}
        ' redrawArea collects the areas whose bitmaps must be re-rendered; each flagged area is
        ' rendered once, at the end of the turn.
        For p1 As Integer = 0 To 20
            redrawArea(p1) = False
        Next p1

        ' The report text restarts each turn, so the log shows only this turn's lines.
        sThisTurn = ""

        ' The report replaces the log while the turn runs, so each line can be seen as it is
        ' added.
        Me.txReport.ResetPage()
        Me.txReport.Visible = True
        Me.txLog.Visible = False
        ' Input stays locked until the turn completes; in the blocked path it is not unlocked
        ' here.
        Disp.Enabled = False

        'ターンスタートレポート

        message = ""
        ' The summed yields are applied here and reused later in the yearly ranking message.
        Globals.World.AddCellYields(foodYield, resourceYield, fundsYield)

        ' Two research flags, for techs 27 and 28, are passed along with the yields.
        Globals.Economy.AdvanceTurn(foodYield, resourceYield, fundsYield, Globals.World.IsTechResearched(27), Globals.World.IsTechResearched(28))

        ' The turn goes on only if the upkeep can be paid; otherwise the outer Else path runs.
        If Globals.Economy.TrySpendFunds(GetConsumption(), message) Then

            AddReport(message)

            '技術獲得

            techId = Globals.World.ConsumeQueuedTech(Globals.Economy.Population)

            If techId > 0 Then

                AddReport("<color=#ffd700>" & Globals.World.GetTechName(techId) & "</color>の技術を獲得しました")
                AddReport(Globals.World.UnlockBuilding(techId))
                AddReport(Globals.World.RevealResource(techId))

                ' Some finished techs change how certain areas are drawn, so their areas are
                ' flagged: techs 49 and 51 flag areas 2, 11 and 12, and the listed others flag all
                ' 20.
                Select Case techId
                    Case 49, 51
                        redrawArea(2) = True
                        redrawArea(11) = True
                        redrawArea(12) = True
                    Case 1, 2, 3, 4, 5, 9, 12, 22, 32
                        For areaIdx As Integer = 1 To 20
                            redrawArea(areaIdx) = True
                        Next areaIdx
                End Select

                ' The current area's bitmap is re-rendered at once; it reaches the screen with the
                ' final copy at the end of the turn.
                Me.RenderArea(currentArea)
                Me.Disp.Refresh()

                ' Item and recipe unlocks produce report text that is empty when nothing was
                ' unlocked.
                AddReport(Globals.Party.UnlockItemsForRecipe(techId))
                AddReport(Globals.Party.UnlockRecipe(techId))

                ' A tech for which IsTechAvailable is true adds a build slot, and one for which
                ' IsTechMarked is true adds a crafting slot; a tech can do both.
                If Globals.World.IsTechAvailable(techId) Then
                    AddReport("建設枠が増えました")
                    Globals.Economy.AddBuildSlots()
                End If

                If Globals.World.IsTechMarked(techId) Then
                    AddReport("アイテム作成枠が増えました")
                    Globals.Economy.AddCraftSlots()
                End If

            End If

            'ユニット行動

            colList = Globals.World.GetPendingCells()
            moveIdx = 0
            foundArea = 0
            returned = False

            ' Records are handled in the collection's order, and battle dialogs and reports follow
            ' the same order.
            For Each rec In colList

                ' The area of every assignment is flagged, because progress or a battle changes
                ' how its tiles look.
                If Not redrawArea(CInt(rec.GetCell(1))) Then
                    redrawArea(CInt(rec.GetCell(1))) = True
                End If

                ' RunExpedition returns 1 or 2 for progress, 3 for a battle or 4 for a message
                ' only, and fills moveIdx and message.
                resultCode = Globals.Party.RunExpedition(CInt(rec.GetCell(0)), CInt(rec.GetCell(1)), CInt(rec.GetCell(2)), moveIdx, message)

                Select Case resultCode

                    Case 1

                        ' In case 1, AdvanceCellProgress returns True when a new area is found and
                        ' stores it in foundArea; that area's minimap entry is shown at once.
                        ' Otherwise returned reports whether the unit came back.
                        If Globals.World.AdvanceCellProgress(CInt(rec.GetCell(0)), moveIdx, False, currentArea, foundArea, returned) Then
                            Me.cMap.SetEntryShown(foundArea, True)
                            Me.cMap.RenderEntries()
                            AddReport("<color=#ffd700>" & Globals.World.GetTileDescription(foundArea) & Globals.World.GetTerrainName(foundArea) & "</color>を発見しました")
                        ElseIf returned Then
                            AddReport(Globals.Party.GetAdventurerName(CInt(rec.GetCell(0))) & "が帰還しました")
                        End If

                        ' A newly found area is flagged so its bitmap is rendered with the new
                        ' tiles.
                        If foundArea > 0 AndAlso Not redrawArea(foundArea) Then
                            redrawArea(foundArea) = True
                        End If

                    Case 2

                        ' Case 2 passes True to AdvanceCellProgress, and the unit's return is
                        ' reported whether or not an area was found.
                        If Globals.World.AdvanceCellProgress(CInt(rec.GetCell(0)), moveIdx, True, currentArea, foundArea, returned) Then
                            Me.cMap.SetEntryShown(foundArea, True)
                            Me.cMap.RenderEntries()
                            AddReport(Globals.World.GetTileDescription(foundArea) & Globals.World.GetTerrainName(foundArea) & "を発見しました")
                        End If

                        AddReport(Globals.Party.GetAdventurerName(CInt(rec.GetCell(0))) & "が帰還しました")

                        If foundArea > 0 AndAlso Not redrawArea(foundArea) Then
                            redrawArea(foundArea) = True
                        End If

                    Case 3

                        AddReport(message)
                        Application.DoEvents()

                        ' ally is the unit's own object and enemy a monster made for the
                        ' assignment's area.
                        ally = Globals.Party.GetAdventurer(CInt(rec.GetCell(0)))
                        enemy = Globals.Party.CreateMonster(CInt(rec.GetCell(1)))

                        ' With "battleshow" on, the battle gets a 400 by 200 display centred on
                        ' the main form; otherwise it is resolved without one. Either way the
                        ' outcome is read from the two morale values afterwards.
                        If CBool(Globals.Settings("battleshow")) Then
                            p1Point = Me.Disp.PointToScreen(Me.Disp.Bounds.Location)
                            battle = New Combat(New Point(CInt(p1Point.X + (Globals.MainForm.ClientSize.Width - 400) / 2), CInt(p1Point.Y + (Globals.MainForm.ClientSize.Height - 200) / 2)), ally, enemy, CInt(rec.GetCell(1)))
                        Else
                            battle = New Combat(ally, enemy)
                        End If

                        ' Ally morale 0 is a defeat: the assignment is released and the unit is
                        ' lost unless a survival roll succeeds.
                        If ally.GetMorale() = 0 Then

                            Globals.World.ReleaseCellAssignment(ally.Id)
                            lost = True

                            ' Units with special code 11 survive when a roll of 1 to 100, taken
                            ' mod 5, is at most their special power; power 2 survives on
                            ' remainders 0, 1 and 2. Other units survive only when the roll mod 6
                            ' is 0.
                            If ally.GetSpecialCode() = 11 Then
                                If Helpers.NextRandom(1, 100) Mod 5 <= ally.GetSpecialPower() Then
                                    lost = False
                                End If
                            ElseIf Helpers.NextRandom(1, 100) Mod 6 = 0 Then
                                lost = False
                            End If

                            If lost Then
                                AddReport("<color=#ff0000>" & ally.Name & "</color>の連絡が途絶えました")
                                Globals.World.ReleaseCellAssignment(ally.Id)
                                Globals.Party.RemoveAdventurer(ally.Id)
                            Else
                                ' Survivors without code 11 take another mod 6 roll: unless it
                                ' gives 0, all seven slots (0 to 6) are emptied and the harsher
                                ' escape line is reported.
                                If ally.GetSpecialCode() <> 11 AndAlso Helpers.NextRandom(1, 100) Mod 6 <> 0 Then
                                    For slot As Integer = 0 To 6
                                        ally.ClearSlot(slot)
                                    Next slot
                                    AddReport("<color=#ffff00>" & ally.Name & "</color>は命からがら逃げ延びました")
                                Else
                                    AddReport(ally.Name & "は逃げ延びました")
                                End If
                                ' Every surviving unit then takes damage equal to its maximum HP.
                                ally.TakeDamage(ally.GetMaxHp())
                            End If

                        ElseIf enemy.GetMorale() = 0 Then

                            ' Enemy morale 0 is a victory: the outcome is rolled with 3, and units
                            ' with special code 8 roll again with their special power.
                            Globals.Party.RollEncounterOutcome(ally.Id, 3)
                            If ally.GetSpecialCode() = 8 Then
                                Globals.Party.RollEncounterOutcome(ally.Id, ally.GetSpecialPower())
                            End If
                            ' Damage after the battle is half of the ally's missing morale: morale
                            ' 40 gives (100 - 40) \ 2 = 30.
                            ally.TakeDamage((100 - ally.GetMorale()) \ 2)

                        Else

                            Globals.Party.RollEncounterOutcome(ally.Id, 1)
                            ally.TakeDamage((100 - ally.GetMorale()) \ 2)

                        End If

                        ' The display is closed for both kinds of battle before the references are
                        ' released.
                        battle.CloseDisplay()
                        battle = Nothing
                        enemy = Nothing

                    Case 4

                        AddReport(message)

                End Select

            Next

            ' Improvements finishing in the current area flag it for redraw; the message is
            ' reported even when the call returns False, and an empty message is dropped.
            If Globals.World.CompleteImprovements(currentArea, message) Then redrawArea(currentArea) = True
            AddReport(message)
            ' The crafting report is empty when nothing finished.
            AddReport(Globals.Party.AdvanceCrafting())

            '取引イベント

            eventType = Globals.World.RollEventOutcome(Globals.Economy.Population, Globals.Economy.Funds, Globals.Economy.Resources, Globals.Economy.Food)

            If eventType > 0 Then

                itemId = 0
                ' A random nation is picked from 1 to 11, and its multiplier is added to a base
                ' rate of 1.
                townId = Helpers.NextRandom(1, 11)
                rate = 1.0
                price = 0

                Select Case eventType

                    Case 1

                        ' The offered item is a random id from 1 to 146, and its Slot5 stat times
                        ' the rate gives the price.
                        itemId = Helpers.NextRandom(1, 146)
                        rate += Globals.World.GetNationMultiplier(townId)
                        ' CInt rounds to the nearest even number on a half: a stat of 25 at rate
                        ' 1.5 gives 37.5, priced 38.
                        price = CInt(Globals.Party.GetItemStat(itemId, SessionRecord.SessionStatus.Slot5) * rate)

                        ' The offer is shown only when the funds cover the price.
                        If price <= Globals.Economy.Funds Then
                            message = "<color=#00ffff>" & Globals.World.GetNationName(townId) & "</color>から<color=#ffd700>" & Globals.Party.GetItemName(itemId) & "</color>を" & vbCrLf & CStr(price) & "エニスで購入して欲しいと連絡がありました" & vbCrLf & vbCrLf & "購入しますか？" & vbCrLf & vbCrLf & Globals.Party.GetItemName(itemId) & " 所持" & CStr(Globals.Party.GetItemStat(itemId, SessionRecord.SessionStatus.Slot10)) & "個" & vbCrLf & vbCrLf & "資金 " & CStr(Globals.Economy.Funds) & "⇒" & CStr(Globals.Economy.Funds - price)
                            If ShowMessage(message, True) Then
                                Globals.Sounds.Play("coin")
                                Globals.Party.StockItem(itemId)
                                Globals.Economy.RemoveFunds(price)
                            End If
                        End If

                    Case 2

                        ' Only an item the party holds can be sold; 0 means there is none, and
                        ' nothing is offered.
                        itemId = Globals.Party.PickRandomItemId()

                        If itemId > 0 Then
                            rate += Globals.World.GetNationMultiplier(townId)
                            ' Fix truncates instead of rounding, so the same 37.5 gives 37 when
                            ' selling.
                            price = CInt(Fix(Globals.Party.GetItemStat(itemId, SessionRecord.SessionStatus.Slot5) * rate))
                            message = "<color=#00ffff>" & Globals.World.GetNationName(townId) & "</color>から<color=#ffd700>" & Globals.Party.GetItemName(itemId) & "</color>を" & vbCrLf & CStr(price) & "エニスで売却して欲しいと連絡がありました" & vbCrLf & vbCrLf & "売却しますか？" & vbCrLf & vbCrLf & Globals.Party.GetItemName(itemId) & " 所持" & CStr(Globals.Party.GetItemStat(itemId, SessionRecord.SessionStatus.Slot10)) & "個" & vbCrLf & vbCrLf & "資金 " & CStr(Globals.Economy.Funds) & "⇒" & CStr(Globals.Economy.Funds + price)
                            If ShowMessage(message, True) Then
                                Globals.Sounds.Play("coin")
                                Globals.Party.UnstockItem(itemId)
                                Globals.Economy.AddFunds(price)
                            End If
                        End If

                    Case 3

                        ' The resource amount is the nation's Slot8 value divided by or multiplied
                        ' by a random factor from 1 to 4, decided by an even or odd roll: Slot8
                        ' 100 with factor 3 gives 33 or 300.
                        If Helpers.NextRandom(1, 100) Mod 2 = 0 Then
                            itemId = Globals.World.GetNationStat(townId, LabeledRecord.LabeledField.Slot8) \ Helpers.NextRandom(1, 4)
                        Else
                            itemId = Globals.World.GetNationStat(townId, LabeledRecord.LabeledField.Slot8) * Helpers.NextRandom(1, 4)
                        End If
                        rate += Globals.World.GetNationMultiplier(townId)
                        ' The price is the amount times the rate, rounded by CInt.
                        price = CInt(itemId * rate)

                        If Globals.Economy.Funds >= price Then
                            message = "<color=#00ffff>" & Globals.World.GetNationName(townId) & "</color>から<color=#ffd700>資源</color>" & CStr(itemId) & "を" & vbCrLf & CStr(price) & "エニスで購入して欲しいと連絡がありました" & vbCrLf & vbCrLf & "購入しますか？" & vbCrLf & vbCrLf & "資源 " & CStr(Globals.Economy.Resources) & "⇒" & CStr(Globals.Economy.Resources + itemId) & vbCrLf & vbCrLf & "資金 " & CStr(Globals.Economy.Funds) & "⇒" & CStr(Globals.Economy.Funds - price)
                            If ShowMessage(message, True) Then
                                Globals.Sounds.Play("coin")
                                Globals.Economy.RemoveFunds(price)
                                Globals.Economy.AddResources(itemId)
                            End If
                        End If

                    Case 4

                        ' The amount is the nation's Slot8 value divided by 1 to 5, and it is
                        ' offered only when the kingdom holds at least that much.
                        itemId = Globals.World.GetNationStat(townId, LabeledRecord.LabeledField.Slot8) \ Helpers.NextRandom(1, 5)
                        rate += Globals.World.GetNationMultiplier(townId)
                        price = CInt(itemId * rate)

                        If Globals.Economy.Resources >= itemId Then
                            message = "<color=#00ffff>" & Globals.World.GetNationName(townId) & "</color>から<color=#ffd700>資源</color>" & CStr(itemId) & "を" & vbCrLf & CStr(price) & "エニスで売却して欲しいと連絡がありました" & vbCrLf & vbCrLf & "売却しますか？" & vbCrLf & vbCrLf & "資源 " & CStr(Globals.Economy.Resources) & "⇒" & CStr(Globals.Economy.Resources - itemId) & vbCrLf & vbCrLf & "資金 " & CStr(Globals.Economy.Funds) & "⇒" & CStr(Globals.Economy.Funds + price)
                            If ShowMessage(message, True) Then
                                Globals.Sounds.Play("coin")
                                Globals.Economy.RemoveResources(itemId)
                                Globals.Economy.AddFunds(price)
                            End If
                        End If

                    Case 5

                        ' The food amount is the nation's Slot10 value times 1 to 5.
                        itemId = Globals.World.GetNationStat(townId, LabeledRecord.LabeledField.Slot10) * Helpers.NextRandom(1, 5)
                        rate += Globals.World.GetNationMultiplier(townId)
                        price = CInt(itemId * rate)

                        If Globals.Economy.Funds >= price Then
                            message = "<color=#00ffff>" & Globals.World.GetNationName(townId) & "</color>から<color=#ffd700>食料</color>" & CStr(itemId) & "を" & vbCrLf & CStr(price) & "エニスで購入して欲しいと連絡がありました" & vbCrLf & vbCrLf & "購入しますか？" & vbCrLf & vbCrLf & "食料 " & CStr(Globals.Economy.Food) & "⇒" & CStr(Globals.Economy.Food + itemId) & vbCrLf & vbCrLf & "資金 " & CStr(Globals.Economy.Funds) & "⇒" & CStr(Globals.Economy.Funds - price)
                            If ShowMessage(message, True) Then
                                Globals.Sounds.Play("coin")
                                Globals.Economy.RemoveFunds(price)
                                Globals.Economy.AddFood(itemId)
                            End If
                        End If

                    Case 6

                        itemId = Helpers.NextRandom(1, 10)
                        ' A unit's rate starts from 10 instead of 1, so the price is the recipe's
                        ' Duration times 10 plus the multiplier.
                        rate = 10.0 + Globals.World.GetNationMultiplier(townId)
                        ' The unit comes from a random recipe, 1 to 10.
                        price = CInt(Globals.Party.GetRecipeStat(itemId, MovieRecord.MovieAttribute.Duration) * rate)

                        If Globals.Economy.Funds >= price Then
                            message = "<color=#00ffff>" & Globals.World.GetNationName(townId) & "</color>からユニット<color=#ffd700>" & Globals.Party.GetRecipeName(itemId) & "</color>を" & vbCrLf & CStr(price) & "エニスで購入して欲しいと連絡がありました" & vbCrLf & vbCrLf & "購入しますか？" & vbCrLf & vbCrLf & "資金 " & CStr(Globals.Economy.Funds) & "⇒" & CStr(Globals.Economy.Funds - price)
                            If ShowMessage(message, True) Then
                                Globals.Sounds.Play("coin")
                                newUnit = Globals.Party.CreateAdventurerFromRecipe(itemId)
                                With newUnit
                                    ' The bought unit is named from the recruited count and given
                                    ' the next free id before it is added.
                                    .Name = "ロンデール兵" & CStr(Globals.Party.GetRecruitedCount())
                                    .Id = Globals.Party.NextFreeAdventurerId()
                                    ' Ten random trainings, each raising one of six stats; a roll
                                    ' outside 1 to 6 trains nothing.
                                    For train As Integer = 1 To 10
                                        Select Case Helpers.NextRandom(1, 6)
                                            Case 1
                                                .TrainStat(Unit.UnitStat.Dash)
                                            Case 2
                                                .TrainStat(Unit.UnitStat.Strike)
                                            Case 3
                                                .TrainStat(Unit.UnitStat.Guard)
                                            Case 4
                                                .TrainStat(Unit.UnitStat.Aim)
                                            Case 5
                                                .TrainStat(Unit.UnitStat.Focus)
                                            Case 6
                                                .TrainStat(Unit.UnitStat.Rally)
                                        End Select
                                    Next train
                                End With
                                ' The unit is added before the funds are removed; both happen only
                                ' after the offer is accepted.
                                Globals.Party.AddAdventurer(newUnit)
                                Globals.Economy.RemoveFunds(price)
                            End If
                        End If

                End Select

            End If

            '月初レポート

            If Globals.Economy.GetMonth() = 1 Then

                ' Runs when the month is 1. Pending messages are processed before the ranking is
                ' built.
                Application.DoEvents()

                prizeText = ""
                prizeItem = 0
                prizeCount = 0

                ' The strongest unit's text and rank are filled through the arguments and then
                ' passed into the ranking message.
                Globals.Party.FindStrongestAdventurer(prizeText, prizeRank)

                ' prizeItem and prizeCount start at 0 and are read back after this call.
                message = Globals.World.BuildRankingMessage(Globals.Economy.GetYear(), Globals.Economy.Population, Globals.Economy.Funds, resourceYield, Globals.Economy.Resources, fundsYield, Globals.Party.GetAdventurerCount(), Globals.Party.GetTurn(), prizeText, prizeRank, foodYield, prizeItem, prizeCount)
                prizeMsg = ""

                ' A prize count above 0 stocks that many of the prize item, one at a time.
                If prizeCount > 0 Then

                    For cnt As Integer = 1 To prizeCount
                        Globals.Party.StockItem(prizeItem)
                    Next cnt

                    prizeMsg = "賞品として<color=#ffa500>" & Globals.Party.GetItemName(prizeItem) & "</color>を" & CStr(prizeCount) & "個貰いました"

                End If

                ' The prize text is joined with a NUL, so ShowMessage shows the message as
                ' separate lines.
                message = message & vbNullChar & prizeMsg

                ShowMessage(message, False)

            End If

            ' FirstFlag makes the all-areas message appear only once; after that the check is
            ' skipped.
            If Globals.World.AllTilesRevealed() AndAlso Not Globals.Economy.FirstFlag Then
                Me.ShowMessage("おめでとうございます。全てのエリアが判明しました" & vbCrLf & vbCrLf & "王国暦" & CStr(Globals.Economy.GetYear()) & "年" & CStr(Globals.Economy.GetMonth()) & "月", False)
                Globals.Economy.FirstFlag = True
            End If

            ' SecondFlag does the same for the all-tiles message.
            If Not Globals.Economy.SecondFlag AndAlso Globals.World.AllCellsReady() Then
                Me.ShowMessage("おめでとうございます。全てのタイルが判明しました" & vbCrLf & vbCrLf & "王国暦" & CStr(Globals.Economy.GetYear()) & "年" & CStr(Globals.Economy.GetMonth()) & "月", False)
                Globals.Economy.SecondFlag = True
            End If

            ' The report says the game was auto-saved right after the event is raised.
            If CBool(Globals.Settings("autosave")) Then
                RaiseEvent AutoSaveNeeded()
                AddReport("オートセーブしました")
            End If

            'マップ更新

            For areaNo As Integer = 1 To 20
                ' Only the flagged areas, 1 to 20, are re-rendered; index 0 is never flagged.
                If redrawArea(areaNo) Then
                    Me.RenderArea(areaNo)
                End If
            Next areaNo

            ' The panel and tech bar are redrawn and the current area is copied over the map, so
            ' the screen shows the results of the whole turn.
            wdGraphics = Graphics.FromImage(Disp.Image)
            Me.DrawKingdomStatus(wdGraphics)
            Me.DrawTechProgress(wdGraphics)
            wdGraphics.DrawImage(areaBitmaps(currentArea), MapLeft, MapTop, New Rectangle(0, 0, MapWidth, MapHeight), GraphicsUnit.Pixel)
            wdGraphics.Dispose()

            Me.Disp.Refresh()

            ' The log is emptied and filled with this turn's report before it takes the report's
            ' place.
            Me.txLog.ResetPage()
            Me.txLog.SetText(sThisTurn)
            Me.txReport.Visible = False
            Me.txLog.Visible = True
            ' Input is unlocked only in this path, before TurnEnded is raised.
            Disp.Enabled = True

            RaiseEvent TurnEnded()

        Else

            ' In the blocked path Disp stays disabled and the report stays visible.
            ShowMessage("", False)

            RaiseEvent TurnEnded()
            RaiseEvent BlockedTurn()

        End If

    End Sub
    ''' <summary>
    ''' Each button's sound request is forwarded with the sound name it provides.
    ''' </summary>
    Private Sub ItemSound(RefStr As String) Handles cmdItem.SoundRequested
        Globals.Sounds.Play(RefStr)
    End Sub
    Private Sub LoadSound(RefStr As String) Handles cmdLoad.SoundRequested
        Globals.Sounds.Play(RefStr)
    End Sub
    Private Sub OrganizeSound(RefStr As String) Handles cmdOrganize.SoundRequested
        Globals.Sounds.Play(RefStr)
    End Sub
    Private Sub SaveSound(RefStr As String) Handles cmdSave.SoundRequested
        Globals.Sounds.Play(RefStr)
    End Sub
    Private Sub SystemSound(RefStr As String) Handles cmdSystem.SoundRequested
        Globals.Sounds.Play(RefStr)
    End Sub
    Private Sub TechSound(RefStr As String) Handles cmdTech.SoundRequested
        Globals.Sounds.Play(RefStr)
    End Sub
    Private Sub UnitSound(RefStr As String) Handles cmdUnit.SoundRequested
        Globals.Sounds.Play(RefStr)
    End Sub

    ''' <summary>
    ''' These delegates are the signatures of the six public events declared at the top.
    ''' </summary>
    Public Delegate Sub TechRequested()
    Public Delegate Sub SaveLoadRequested(cmd As String)
    Public Delegate Sub TurnBlocked()
    Public Delegate Sub TurnFinished()
    Public Delegate Sub AutoSaveRequested()
    Public Delegate Sub TurnStarted()
End Class
