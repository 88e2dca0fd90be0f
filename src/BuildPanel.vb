' A dialog for choosing and placing a building on one map cell, identified by area, row and
' column. The constructor reads the cell's terrain kind and fills a scrollable grid with the
' building options for that terrain and the current resources. Hovering a row redraws a preview on
' the right: a composed tile, the computed food, industry and trade yields, the cost, the allowed
' terrains and a description. Selecting a row stores an affordable building ID in cTarget.
' Confirming the dialog places that building and deducts its cost.
Partial Public Class BuildPanel
    Inherits MessageDialog

    Private WithEvents cList As GraphicalGrid

    'メンバ
    Dim cArea As Integer
    Dim cRow As Integer
    Dim cCol As Integer
    Dim cKind As Integer

    ''' <summary>
    ''' Building ID chosen for construction; 0 means nothing is selected, or the selected row could
    ''' not be afforded.
    ''' </summary>
    Dim cTarget As Integer = 0
    ''' <summary>
    ''' Edge length in pixels of one icon in the sprite sheets and of the preview bitmap; an icon at
    ''' sheet row 2, column 3 is cut from the source rectangle (240, 160, 80, 80).
    ''' </summary>
    Private Const cBSize As Integer = 80

    Public Sub New(ByVal pLocationOnWindow As Point, ByVal pSizeOfBg As Size, _
                    ByVal area As Integer, ByVal row As Integer, ByVal col As Integer)
        MyBase.New(pLocationOnWindow, pSizeOfBg, "建設")

        cArea = area
        cRow = row
        cCol = col

        ' Bonus slot 4 of the cell is the terrain kind. It filters the grid's options and picks
        ' the terrain icon in the preview.
        cKind = World.GetCellBonus(cArea, cRow, cCol, 4)

        cList = New GraphicalGrid(New Point(50, 50), Display.Image)
        With cList
            .CheckMode = False
            .MaxDisplayRows = 21
            .SetScrollBarImage(Images.GetImage("スクロール"))
            ' The options depend on the terrain kind and on the resources at the moment the dialog
            ' opens.
            .LoadData(Table.FindHeaders("建設"), World.GetBuildingOptions(cKind, Economy.Resources))
            .Enabled = True
            .Visible = True
        End With

        ' The grid must be added to Display's controls to be shown and to raise the hover, select
        ' and sound events handled below.
        Display.Controls.Add(cList)
    End Sub

    Private Sub DrawBuildPreview(buildingId As Integer)
        ' Clears the whole right-hand area, 520..810 by 50..480, before each redraw so text from
        ' the previously hovered row does not remain. The lowest terrain icon row ends at 240 +
        ' 2*80 + 80 = 480, inside this area.
        DrawBackgroundPart(520, 50, 290, 430)
        '背景をやきなおす
        Dim tmpImage As New Bitmap(cBSize, cBSize)
        Using g As Graphics = Graphics.FromImage(tmpImage)

            '地形画像
            Dim img_tileX, img_tileY As Integer
            ' The icon position comes back as row then column, which is why Y is passed before X.
            Economy.TryGetIconPosition("タイル", cKind, img_tileY, img_tileX)
            g.DrawImage(Images.GetImage("地形一覧"), 0, 0, _
                New Rectangle(img_tileX * cBSize, img_tileY * cBSize, _
                              cBSize, cBSize), GraphicsUnit.Pixel)

            '産出
            Economy.TryGetIconPosition("改善", buildingId, img_tileY, img_tileX)
            ' The layers are drawn at the same origin in order: terrain, building, resource, then
            ' the info overlay, so later ones cover earlier ones.
            g.DrawImage(Images.GetImage("建物一覧"), 0, 0, _
                New Rectangle(img_tileX * cBSize, img_tileY * cBSize, _
                              cBSize, cBSize), GraphicsUnit.Pixel)

            ' Bonus slot 5 holds the cell's resource; 0 or less means none, and the resource layer
            ' is skipped.
            Dim img_resource As Integer = World.GetCellBonus(cArea, cRow, cCol, 5)
            If img_resource > 0 Then
                Economy.TryGetIconPosition("資源", img_resource, img_tileY, img_tileX)
                g.DrawImage(Images.GetImage("資源一覧"), 0, 0, _
                    New Rectangle(img_tileX * cBSize, img_tileY * cBSize, _
                                  cBSize, cBSize), GraphicsUnit.Pixel)
            End If

            'マップデータをもとに計算
            Dim pro_food, pro_industry, pro_trade As Integer
            ' Base yields come from the map cell, and the candidate building's columns 3, 4 and 5
            ' are added on top.
            World.ComputeCellYield(cArea, cRow, cCol, _
                pro_food, pro_industry, pro_trade)
            'タイル履歴
            pro_food = pro_food + _
                       World.GetBuildingValue(buildingId, 3)
            pro_industry = pro_industry + _
                           World.GetBuildingValue(buildingId, 4)
            pro_trade = pro_trade + _
                        World.GetBuildingValue(buildingId, 5)
            ' An adjacent building of type 10, 11 or 12 adds 1 only to a yield that is already
            ' positive, so a 0 yield stays 0.
            If pro_food > 0 AndAlso _
               World.HasAdjacentBuilding(cArea, cRow, cCol, 10) = True Then
                pro_food = pro_food + 1
            End If
            If pro_industry > 0 AndAlso _
               World.HasAdjacentBuilding(cArea, cRow, cCol, 11) = True Then
                pro_industry = pro_industry + 1
            End If
            If pro_trade > 0 AndAlso _
               World.HasAdjacentBuilding(cArea, cRow, cCol, 12) = True Then
                pro_trade = pro_trade + 1
            End If

            '建物
            '博物館がある
            If buildingId = 5 AndAlso _
               img_resource = 7 Then
                If World.IsTechResearched(6) = True Then
                    pro_trade = pro_trade + 1
                End If
                If World.IsTechResearched(7) = True Then
                    pro_trade = pro_trade + 3
                End If
            End If
            If img_resource = 5 Then
                '石炭火力発電を保有に
                If World.IsTechResearched(23) = True Then
                    pro_industry = pro_industry + 2
                End If
            End If
            '万里の長城を保有に
            If buildingId = 2 Then
                If World.IsTechResearched(19) = True Then
                    pro_food = pro_food + 2
                End If
            ElseIf buildingId = 3 Then
                If World.IsTechResearched(26) = True Then
                    pro_food = pro_food + 2
                End If
            ElseIf buildingId = 6 Then
                If World.IsTechResearched(52) = True Then
                    pro_trade = pro_trade + 2
                End If
            End If
            ' Because buildingId has one value, at most one branch of this chain applies. Doubling
            ' happens before the multipliers below: food 3 doubles to 6, then with oFood 1.5
            ' becomes 9.
            If buildingId = 2 AndAlso _
               World.HasAdjacentBuilding(cArea, cRow, cCol, 8) = True Then
                pro_food = pro_food * 2
            ElseIf buildingId = 5 AndAlso _
                   World.HasAdjacentBuilding(cArea, cRow, cCol, 9) = True Then
                pro_industry = pro_industry * 2
            ElseIf buildingId = 10 Then
                ' Types 10 and 11 add one trade for each neighbouring bonus that
                ' CountAdjacentBonuses counts with key 1 or 2.
                pro_trade = pro_trade + World.CountAdjacentBonuses(cArea, cRow, cCol, 1)
            ElseIf buildingId = 11 Then
                pro_trade = pro_trade + World.CountAdjacentBonuses(cArea, cRow, cCol, 2)
            End If

            'growUnit 技術効果
            '料理、集会、政治体制
            Dim oFood, oIndustry, oTrade As Single
            ' Bonuses add to a base of 1.0 instead of multiplying each other. For example, flag 13
            ' with techs 10 and 11 researched gives industry 1.0+0.5+0.5+1.0 = 3.0.
            oFood = 1.0
            oIndustry = 1.0
            oTrade = 1.0
            If World.HasAdjacentBuilding(cArea, cRow, cCol, 13) = True Then
                oFood = oFood + 0.5
                oIndustry = oIndustry + 0.5
                oTrade = oTrade + 0.5
            End If
            '清掃
            If World.IsTechResearched(10) = True Then
                oIndustry = oIndustry + 0.5
            End If
            '財政
            If World.IsTechResearched(11) = True Then
                oIndustry = oIndustry + 1.0
            End If
            '農業、記録
            If World.IsTechResearched(20) = True Then
                oFood = oFood + 0.5
            End If
            If World.IsTechResearched(21) = True Then
                oFood = oFood + 1.0
            End If
            '立法、国際貿易
            If World.IsTechResearched(37) = True Then
                oTrade = oTrade + 0.5
            End If
            If World.IsTechResearched(38) = True Then
                oTrade = oTrade + 0.5
            End If
            '小数点非表示
            pro_food = CInt(Fix(pro_food * oFood))
            pro_industry = CInt(Fix(pro_industry * oIndustry))
            pro_trade = CInt(Fix(pro_trade * oTrade))

            '情報出力
            g.DrawImage(Images.GetImage("タイル情報"), 0, 0, _
                New Rectangle(0, 0, _
                              cBSize, cBSize), GraphicsUnit.Pixel)


            Dim font As New Font("MS UI Gothic", 14)
            Dim brush As New SolidBrush(Color.Gold)
            Dim stringFormat As New StringFormat
            stringFormat.Alignment = StringAlignment.Far
            stringFormat.LineAlignment = StringAlignment.Far
            Dim drawRect As New RectangleF
            ' Each number is right- and bottom-aligned in a 28 by 20 box at x 15, stepping down 20
            ' pixels per line: food at y 15, industry at 35, trade at 55.
            drawRect.X = 15.0F
            drawRect.Y = 15.0F
            drawRect.Width = 28.0F
            drawRect.Height = 20.0F
            g.DrawString(pro_food.ToString, font, brush, drawRect, stringFormat)
            drawRect.Y = drawRect.Y + 20.0F
            g.DrawString(pro_industry.ToString, font, brush, drawRect, stringFormat)
            drawRect.Y = drawRect.Y + 20.0F
            g.DrawString(pro_trade.ToString, font, brush, drawRect, stringFormat)
            font.Dispose()
            brush.Dispose()
            stringFormat.Dispose()

        End Using
        ' The composed 80 by 80 tile is placed at (600, 50) on the panel and then released.
        DrawImageLayer(tmpImage, 600, 50, 0, 0, 80, 80, True)
        tmpImage.Dispose()

        '建設の選択肢表示
        Dim need_trade_resource As Integer
        need_trade_resource = World.GetBuildingValue(buildingId, 7)
        ' An affordable cost is shown as current⇒remaining in white, for example 10 resources and
        ' a cost of 4 give 資源 10⇒6. Otherwise only the current amount is shown, in red.
        If need_trade_resource <= Economy.Resources Then
            DrawText("資源 " & CStr(Economy.Resources) & "⇒" & CStr(Economy.Resources - _
                            need_trade_resource), 600, 130, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        Else
            DrawText("資源 " & CStr(Economy.Resources), 600, 130, 200, 25, Color.Red, StringAlignment.Near, StringAlignment.Center, True)
        End If


        DrawText("建設可能地形", 520, 200, 270, 20, Color.White, StringAlignment.Center, StringAlignment.Center, True)
        Dim i As Integer = 0

        ' The terrains that allow this building fill a grid three icons wide; the fifth match (i =
        ' 4) goes at (600, 320), with its name 60 pixels lower.
        For tmp_tile As Integer = 1 To 8
            If World.HasPrerequisite(buildingId, tmp_tile) = True Then
                Dim img_tileX, img_tileY As Integer
                Economy.TryGetIconPosition("タイル", tmp_tile, img_tileY, img_tileX)
                DrawImageLayer(Images.GetImage("地形一覧"), 520 + (i Mod 3) * 80, 240 + (i \ 3) * 80, _
                                 img_tileX * cBSize, img_tileY * cBSize, cBSize, cBSize, True)
                DrawText(World.GetTerrainTypeName(tmp_tile), 520 + (i Mod 3) * 80, 240 + (i \ 3) * 80 + 60, 80, 20, Color.White, StringAlignment.Center, StringAlignment.Center, False)
                i = i + 1
            End If
        Next
        '説明
        Dim str_kousetsu As String = ""

        ' Only IDs 2, 5 and 8 through 12 have a description; for any other ID an empty string is
        ' drawn.
        Select Case buildingId
            Case 2
                str_kousetsu = "周囲8タイルに風車があると、食料2倍"
            Case 5
                str_kousetsu = "周囲8タイルに精錬所があると、資源2倍"
            Case 8
                str_kousetsu = "周囲8タイルにある畑の食料2倍"
            Case 9
                str_kousetsu = "周囲8タイルにある採掘所の資源2倍"
            Case 10
                str_kousetsu = "周囲8タイルの食糧を生産するタイルに、食料+1"
            Case 11
                str_kousetsu = "周囲8タイルの資源を生産するタイルに、資源+1"
            Case 12
                str_kousetsu = "周囲8タイルの交易を生産するタイルに、交易+1"
        End Select

        DrawText(str_kousetsu, 520, 150, 240, 40, Color.White, StringAlignment.Near, StringAlignment.Center, True)

        ' Refreshing makes the drawing to the background and layers above visible.
        Display.Refresh()

    End Sub

    ''' <summary>
    ''' Runs when the base dialog is confirmed: the building is assigned to the stored cell, and
    ''' then its cost is taken from the same cTarget.
    ''' </summary>
    Private Sub click_build() Handles MyBase.Confirmed
        Call Sounds.Play("build")
        Call World.AssignBuilding(cArea, cRow, cCol, cTarget)
        ' Column 7 is the same cost checked in cList_RowSelected and previewed in
        ' DrawBuildPreview.
        Call Economy.RemoveResources(World.GetBuildingValue(cTarget, 7))
    End Sub

    Private Sub cList_RowHovered(ByVal rowIndex As Integer, ByVal subIndex As Integer) Handles cList.RowHovered
        ' The hovered row's ID column text becomes the building ID for the preview, so the preview
        ' follows the mouse and not the selection.
        Call DrawBuildPreview(cList.GetCellText(rowIndex, "ID"))
    End Sub

    Private Sub cList_RowSelected(ByVal rowIndex As Integer, ByVal subIndex As Integer) Handles cList.RowSelected
        ' An unchecked row clears the choice and disables OK, so a previous selection cannot be
        ' built after it has been deselected.
        If cList.IsRowChecked(rowIndex) = True Then
            cTarget = cList.GetCellText(rowIndex, "ID")
            OkEnabled = True

            ' Affordability is checked again against the current resources; a row shown in the
            ' grid is rejected here if its cost is more than the resources.
            If Economy.Resources < World.GetBuildingValue(cTarget, 7) Then
                cTarget = 0
                OkEnabled = False
            End If
        Else
            cTarget = 0
            OkEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' The grid's sound requests are passed straight to the shared player.
    ''' </summary>
    Private Sub cList_SoundRequested(ByVal soundName As String) Handles cList.SoundRequested
        Call Sounds.Play(soundName)
    End Sub
End Class
