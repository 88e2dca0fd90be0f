''' <summary>
''' 編成: equips and unequips items on a unit that is not exploring. Every change is applied at
''' once through GameState.EquipItem, so OK (閉じる) and × only close the dialog.
''' </summary>
Public Class UnitEquipScreen
    Inherits MessageDialog

    Private WithEvents cUnits As GraphicalGrid
    Private WithEvents cItems As GraphicalGrid
    Private WithEvents cUnequip As GraphicalLabel
    ''' <summary>
    ''' One button per panel row. The row shows cSlots(row), so a unit without optional slots uses
    ''' only the first three buttons.
    ''' </summary>
    Private cSlotButtons(6) As GraphicalLabel
    Private cSlots As New List(Of Integer)
    Private Const cUnit_W As Integer = 70
    Private Const cItem_W As Integer = 50
    ''' <summary>
    ''' 0 means no unit is checked, and -1 means no slot is chosen.
    ''' </summary>
    Private cUnitID As Integer
    Private cSlot As Integer

    Public Sub New(ByVal location As Point, ByVal size As Size, Optional ByVal Text As String = "閉じる")
        MyBase.New(location, size, Text)
        Me.cUnitID = 0
        Me.cSlot = -1

        Me.cUnits = New GraphicalGrid(New Point(20, 40), Me.Display.Image)
        With Me.cUnits
            .CheckMode = False
            .MaxDisplayRows = 11
            .SetScrollBarImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.FindHeaders("探索"), Globals.Party.ListIdleAdventurers(Globals.World.GetAssignedCells()))
            .Enabled = True
            .Visible = True
        End With
        Me.Display.Controls.Add(Me.cUnits)

        ' Loaded by SelectSlot with the items of the chosen slot's kind.
        Me.cItems = New GraphicalGrid(New Point(20, 290), Me.Display.Image)
        With Me.cItems
            .CheckMode = False
            .MaxDisplayRows = 12
            .SetScrollBarImage(Globals.Images.GetImage("スクロール"))
            .Visible = False
        End With
        Me.Display.Controls.Add(Me.cItems)

        For row As Integer = 0 To 6
            Dim r As Integer = row
            Me.cSlotButtons(row) = New GraphicalLabel(New Point(500, 120 + row * 30), New Size(60, 25))
            With Me.cSlotButtons(row)
                .FontSize = 12
                .SetImage(Me.Display.Image)
                .Visible = False
            End With
            AddHandler Me.cSlotButtons(row).LeftClicked, Sub() Me.SelectSlot(Me.cSlots(r))
            AddHandler Me.cSlotButtons(row).SoundRequested, AddressOf Me.cList_SoundRequested
            Me.Display.Controls.Add(Me.cSlotButtons(row))
        Next

        Me.cUnequip = New GraphicalLabel(New Point(560, 357), New Size(80, 25))
        With Me.cUnequip
            .Caption = "外す"
            .FontSize = 14
            .SetImage(Me.Display.Image)
            .IsActive = False
            .Visible = False
        End With
        Me.Display.Controls.Add(Me.cUnequip)

        ' Nothing waits for confirmation, so 閉じる is usable from the start.
        Me.OkEnabled = True
    End Sub

    ''' <summary>
    ''' Shows the unit's slots and hides the item list until a slot is chosen. 0 clears the panel.
    ''' </summary>
    Friend Sub SelectUnit(ByVal unitId As Integer)
        Me.cUnitID = unitId
        Me.cSlot = -1
        Me.cItems.Visible = False
        Me.drawUnitDetail()
    End Sub

    ''' <summary>
    ''' Lists the owned items that fit the slot: 装飾品 for slot 6, 装備 for the others.
    ''' </summary>
    Friend Sub SelectSlot(ByVal slot As Integer)
        If Me.cUnitID = 0 Then Exit Sub
        Me.cSlot = slot
        Me.cItems.LoadData(Globals.Table.FindHeaders(If(slot = 6, "装飾品", "装備")), Globals.Party.ListItemsByCategory(Me.slotKind(slot)))
        Me.drawUnitDetail()
    End Sub

    ''' <summary>
    ''' EquipItem takes the item out of stock and puts the previous one back.
    ''' </summary>
    Friend Sub EquipSelected(ByVal itemId As Integer)
        If Me.cUnitID = 0 OrElse Me.cSlot < 0 Then Exit Sub
        Globals.Party.EquipItem(Me.cUnitID, Me.cSlot, itemId)
        Me.refreshLists()
    End Sub

    Friend Sub UnequipSelected() Handles cUnequip.LeftClicked
        If Me.cUnitID = 0 OrElse Me.cSlot < 0 Then Exit Sub
        Globals.Party.EquipItem(Me.cUnitID, Me.cSlot, 0)
        Me.refreshLists()
    End Sub

    ''' <summary>
    ''' Weapon and armour kinds come from the unit's class. Slots 2 to 6 take kinds 9 to 13 (腕, 靴,
    ''' 盾, 兜, 装飾品), the same pairing as the class flags in UnitShopDialog and ExplorationPanel.
    ''' </summary>
    Private Function slotKind(ByVal slot As Integer) As Integer
        Dim unitClass As ModeSettings = Globals.Party.GetArea(Globals.Party.GetAdventurerDropTableId(Me.cUnitID))
        Select Case slot
            Case 0
                Return unitClass.Height
            Case 1
                Return unitClass.Depth
            Case Else
                Return slot + 7
        End Select
    End Function

    Private Sub refreshLists()
        ' The stat cells 2 to 7 of ListIdleAdventurers follow UnitStat Strike to Rally, so the
        ' unit's row is updated in place and keeps its check and scroll position.
        For row As Integer = 0 To Me.cUnits.LastRowIndex
            If CInt(Me.cUnits.GetCellText(row, "ID")) = Me.cUnitID Then
                For stat As Integer = Unit.UnitStat.Strike To Unit.UnitStat.Rally
                    Me.cUnits(row, stat + 1) = Globals.Party.GetAdventurerConditionValue(Me.cUnitID, stat).ToString()
                Next
            End If
        Next
        ' Quantities changed, so the item list is loaded again.
        Me.SelectSlot(Me.cSlot)
    End Sub

    Private Sub drawUnitDetail()
        Dim chip_x, chip_y, y As Integer
        Me.DrawBackgroundPart(500, 40, 290, 360)
        Me.cSlots.Clear()
        If Me.cUnitID > 0 Then
            Dim dropId As Integer = Globals.Party.GetAdventurerDropTableId(Me.cUnitID)
            Globals.Economy.TryGetIconPosition("ユニット", dropId, chip_y, chip_x)
            Me.DrawImageLayer(Globals.Images.GetImage("ユニット一覧"), 500, 40, chip_x * cUnit_W, chip_y * cUnit_W, cUnit_W, cUnit_W, True)
            Me.DrawText(Globals.Party.GetAdventurerName(Me.cUnitID), 580, 40, 210, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)

            ' Rows in the order ExplorationPanel draws them: 武器, 防具, 兜, 篭手, 盾, 靴, 装飾品.
            Dim unitClass As ModeSettings = Globals.Party.GetArea(dropId)
            Me.cSlots.Add(0)
            Me.cSlots.Add(1)
            If unitClass.IsActive Then Me.cSlots.Add(5)
            If unitClass.IsEnabled Then Me.cSlots.Add(2)
            If unitClass.IsLocked Then Me.cSlots.Add(4)
            If unitClass.IsVisible Then Me.cSlots.Add(3)
            Me.cSlots.Add(6)
        End If

        For row As Integer = 0 To 6
            If row < Me.cSlots.Count Then
                Dim slot As Integer = Me.cSlots(row)
                Dim kind As Integer = Me.slotKind(slot)
                y = 120 + row * 30
                With Me.cSlotButtons(row)
                    .Caption = Globals.Party.GetEquipmentKind(kind)
                    .IsToggled = (slot = Me.cSlot)
                    .Visible = True
                End With
                ' GetCategoryName names the 探索 column that the slot's total feeds.
                Me.DrawText(Globals.Party.GetCategoryName(kind), 565, y, 60, 25, Color.White, StringAlignment.Center, StringAlignment.Center, True)
                Me.DrawText(Globals.Party.DescribeEquipment(Me.cUnitID, slot, True), 630, y, 160, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
            Else
                Me.cSlotButtons(row).Visible = False
            End If
        Next

        If Me.cSlot >= 0 Then
            Globals.Economy.TryGetIconPosition("アイテム", Me.slotKind(Me.cSlot), chip_y, chip_x)
            Me.DrawImageLayer(Globals.Images.GetImage("アイテム一覧"), 500, 345, chip_x * cItem_W, chip_y * cItem_W, cItem_W, cItem_W, True)
            Me.cUnequip.IsActive = CInt(Globals.Party.GetAdventurer(Me.cUnitID).GetSlotValue(Me.cSlot)) > 0
        Else
            Me.cUnequip.IsActive = False
        End If
        Me.cUnequip.Visible = Me.cSlot >= 0
        Me.Display.Refresh()
    End Sub

    Private Sub cUnits_RowSelected(ByVal Index As Integer, ByVal n As Integer) Handles cUnits.RowSelected
        ' Unchecking the row clears the panel.
        If Me.cUnits.IsRowChecked(Index) Then
            Me.SelectUnit(CInt(Me.cUnits.GetCellText(Index, "ID")))
        Else
            Me.SelectUnit(0)
        End If
    End Sub

    Private Sub cItems_RowSelected(ByVal Index As Integer, ByVal n As Integer) Handles cItems.RowSelected
        ' Checking an item equips it at once; the list is then reloaded unchecked.
        If Me.cItems.IsRowChecked(Index) Then Me.EquipSelected(CInt(Me.cItems.GetCellText(Index, "ID")))
    End Sub

    Private Sub cList_SoundRequested(ByVal n As String) Handles cUnits.SoundRequested, cItems.SoundRequested, cUnequip.SoundRequested
        Globals.Sounds.Play(n)
    End Sub

End Class
