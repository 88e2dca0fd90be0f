' Lets the player pick an item from a grid and either queue it for crafting through the dialog's
' confirm action or, through the 緊急生産 label, stock it at once for a higher price. Hovering a row
' previews its icon, resource change and stat name in the detail area, and leaving the grid
' redraws the checked item's detail. cItemID is the shared state: cList_RowSelected sets it along
' with the OK and force-craft enablement, and both purchase paths read it, so a row must be
' checked before either path is used. An item's Slot5 stat is its price in resources.
Partial Public Class ProductionDialog
    Inherits MessageDialog

    Private WithEvents cList As GraphicalGrid
    Private WithEvents cForceCraft As GraphicalLabel
    Private Const cItem_W As Integer = 50
    Private cDetailLeft As Integer
    ''' <summary>
    ''' Id of the checked row, or 0 when none is checked; the constructor sets it to 0, and
    ''' afterwards only cList_RowSelected changes it.
    ''' </summary>
    Private cItemID As Integer

    Public Sub New(ByVal location As Point, ByVal size As Size, Optional ByVal Text As String = "閉じる")
        MyBase.New(location, size, Text)
        Me.cDetailLeft = 560
        Me.cItemID = 0

        ' The grid draws onto the dialog's display image at (50, 50), shows at most 21 rows with a
        ' scroll bar image, and must carry an ID column that the row handlers parse.
        Me.cList = New GraphicalGrid(New Point(50, 50), Me.Display.Image)
        With Me.cList
            .CheckMode = False
            .MaxDisplayRows = 21
            .SetScrollBarImage(Globals.Images.GetImage("スクロール"))
            .LoadData(Globals.Table.FindHeaders("Item"), Globals.Party.ListEquippedItems(Globals.Economy.Resources))
            .Enabled = True
            .Visible = True
        End With
        Me.Display.Controls.Add(Me.cList)

        ' The label sits 220 px from the right edge and 30 px from the bottom edge and starts
        ' inactive; only cList_RowSelected can activate it.
        Me.cForceCraft = New GraphicalLabel(New Point(Me.Size.Width - 220, Me.Size.Height - 30), New Size(100, 25))
        With Me.cForceCraft
            .Caption = "緊急生産"
            .FontSize = 14
            .SetImage(Me.Display.Image)
            .IsActive = False
        End With
        Me.Display.Controls.Add(Me.cForceCraft)

        ' cDetailLeft is used only as the left x of the detail area, 560 px.
        Me.DrawText(Globals.Party.DescribeCrafting(), Me.cDetailLeft, 200, 230, 200, Color.White, StringAlignment.Near, StringAlignment.Near, True)
        ' cForceCraft has no Handles clause, so its click handler is attached here once the label
        ' exists.
        AddHandler Me.cForceCraft.LeftClicked, AddressOf Me.cForceCraft_LeftClicked
    End Sub

    Private Sub StartCraft() Handles MyBase.Confirmed
        Dim cost As Integer
        ' The three sounds are spaced 400 ms apart by sleeping, so the calling thread is blocked
        ' for about 800 ms before resources are charged.
        Dim w As Integer = 400
        Globals.Sounds.Play("craft")
        Threading.Thread.Sleep(w)
        Globals.Sounds.Play("craft")
        Threading.Thread.Sleep(w)
        Globals.Sounds.Play("craft")

        ' The cost is taken from the resources before the item goes into production.
        cost = Globals.Party.GetItemStat(Me.cItemID, SessionRecord.SessionStatus.Slot5)
        Globals.Economy.RemoveResources(cost)
        Globals.Party.StartCrafting(Me.cItemID)
    End Sub

    ''' <summary>
    ''' 緊急生産: four times the cost in resources and the cost in funds stock the item at once. The
    ''' dialog then closes with OK without Confirmed, so no normal order is placed.
    ''' </summary>
    Private Sub cForceCraft_LeftClicked()
        ' For example, a cost of 30 takes 120 resources and 30 funds; cList_RowSelected activates
        ' the label only when both amounts are available.
        Dim cost As Integer = Globals.Party.GetItemStat(Me.cItemID, SessionRecord.SessionStatus.Slot5)
        Globals.Sounds.Play("craft")
        Globals.Economy.RemoveResources(cost * 4)
        Globals.Economy.RemoveFunds(cost)
        Globals.Party.StockItem(Me.cItemID)
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cList_MouseLeft() Handles cList.MouseLeft
        ' Clears the 200×110 block from y 50 to 160, which covers the icon and both text rows of
        ' drawItemDetail, so hover previews are erased; the checked item is then redrawn, and with
        ' cItemID 0 the area stays empty.
        Me.DrawBackgroundPart(Me.cDetailLeft, 50, 200, 110)
        If Me.cItemID > 0 Then Me.drawItemDetail(Me.cItemID)
        Me.Display.Refresh()
    End Sub

    Private Sub drawItemDetail(ByVal ItemID As Integer)
        Dim CraftPoint As Integer
        Dim g As Graphics = Graphics.FromImage(Me.Display.Image)
        ' Slot2 holds the item's icon index and Slot5 holds its resource cost.
        Dim ItemImage As Integer = Globals.Party.GetItemStat(ItemID, SessionRecord.SessionStatus.Slot2)
        CraftPoint = Globals.Party.GetItemStat(ItemID, SessionRecord.SessionStatus.Slot5)
        Dim chip_x, chip_y As Integer
        ' The lookup writes the sheet row to chip_y and the column to chip_x; cells are 50 px
        ' square, so row 2, column 3 copies the source rectangle at (150, 100).
        Globals.Economy.TryGetIconPosition("アイテム", ItemImage, chip_y, chip_x)
        Me.DrawImageLayer(Globals.Images.GetImage("アイテム一覧"), Me.cDetailLeft, 50, cItem_W * chip_x, cItem_W * chip_y, cItem_W, cItem_W, True)

        ' Only the text band from y 110 to 160 is cleared, so moving between hovered rows does not
        ' leave the previous resource line or stat name behind.
        Me.DrawBackgroundPart(Me.cDetailLeft, 110, 200, 50)
        ' Affordable items show the before and after amounts in white, e.g. 120 resources with a
        ' cost of 30 gives 資源 120⇒90; otherwise only the current amount is shown, in red.
        If CraftPoint <= Globals.Economy.Resources Then
            Me.DrawText("資源 " & Globals.Economy.Resources & "⇒" & Globals.Economy.Resources - CraftPoint, Me.cDetailLeft, 110, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        Else
            Me.DrawText("資源 " & Globals.Economy.Resources, Me.cDetailLeft, 110, 200, 25, Color.Red, StringAlignment.Near, StringAlignment.Center, True)
        End If
        ' A Slot7 value of 0 or less draws no stat name line.
        If Globals.Party.GetItemStat(ItemID, SessionRecord.SessionStatus.Slot7) > 0 Then
            Me.DrawText(Globals.Party.GetStatName(Globals.Party.GetItemStat(ItemID, SessionRecord.SessionStatus.Slot7)), Me.cDetailLeft, 135, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        End If
        g.Dispose()
        Me.Display.Refresh()
    End Sub

    Private Sub cList_RowHovered(ByVal Index As Integer, ByVal n As Integer) Handles cList.RowHovered
        ' Hovering only previews the row and leaves cItemID unchanged; CInt throws if the ID text
        ' is not numeric.
        Dim c As Integer = CInt(Me.cList.GetCellText(Index, "ID"))
        Me.drawItemDetail(c)
    End Sub

    Private Sub cList_RowSelected(ByVal Index As Integer, ByVal n As Integer) Handles cList.RowSelected
        ' Unchecking a row resets cItemID to 0 and disables both actions.
        If Me.cList.IsRowChecked(Index) Then
            Me.cItemID = CInt(Me.cList.GetCellText(Index, "ID"))
            Dim cost As Integer = Globals.Party.GetItemStat(Me.cItemID, SessionRecord.SessionStatus.Slot5)
            If cost <= Globals.Economy.Resources Then
                Me.OkEnabled = True
                ' The force label needs four times the cost in resources and the cost in funds,
                ' e.g. a cost of 30 with 100 resources enables OK but not the label; in every
                ' branch the label is active only while OK is enabled.
                Me.cForceCraft.IsActive = cost * 4 <= Globals.Economy.Resources AndAlso cost <= Globals.Economy.Funds
            Else
                Me.OkEnabled = False
                Me.cForceCraft.IsActive = False
            End If
        Else
            Me.OkEnabled = False
            Me.cForceCraft.IsActive = False
            Me.cItemID = 0
        End If
    End Sub

    Private Sub cList_SoundRequested(ByVal n As String) Handles cList.SoundRequested
        Globals.Sounds.Play(n)
    End Sub

End Class
