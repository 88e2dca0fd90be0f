''' <summary>
''' Lists the hireable unit recipes in a grid, previews a hovered or checked recipe's icons and
''' funds change on the right, and hires the checked recipe when the dialog is confirmed. cUnitID
''' holds the checked recipe (0 for none) and is set by cList_RowSelected, which also enables OK
''' only when funds cover the price; hire and cList_MouseLeft read it. The price is the recipe stat
''' read with MovieAttribute.Duration, and hire deducts it after adding the new unit. The name box
''' supplies the unit's name, which is cut to eight characters and refilled with a default when left
''' empty.
''' </summary>
Public Class UnitShopDialog
    Inherits MessageDialog

    Private WithEvents cList As GraphicalGrid
    Private WithEvents cUnitName As TextBox
    Private Const cUnit_W As Integer = 70
    Private Const cItem_W As Integer = 50
    ''' <summary>
    ''' Recipe id of the checked row, or 0 when none is checked.
    ''' </summary>
    Private cUnitID As Integer

    Public Sub New(ByVal location As Point, ByVal size As Size, Optional ByVal Text As String = "閉じる")
        MyBase.New(location, size, Text)
        Me.cUnitID = 0

        Me.cList = New GraphicalGrid(New Point(50, 50), Me.Display.Image)
        With Me.cList
            .CheckMode = False
            .SetScrollBarImage(Globals.Images.GetImage("スクロール"))
            ' Recipes are listed for the current funds, and the grid's ID column is parsed by the
            ' row handlers.
            .LoadData(Globals.Table.FindHeaders("Unit"), Globals.Party.ListUnlockedRecipes(Globals.Economy.Funds))
            .Enabled = True
            .Visible = True
        End With
        Me.Display.Controls.Add(Me.cList)

        Me.cUnitName = New TextBox
        With Me.cUnitName
            ' The box sits 680 px from the left and 80 px above the bottom edge; its default is
            ' the fixed prefix followed by the recruited count, the same default that
            ' cUnitName_Leave restores.
            .Location = New Point(680, Me.Size.Height - 80)
            .Size = New Size(100, 25)
            .Text = "ロンデール兵" & Globals.Party.GetRecruitedCount()
        End With
        Me.Display.Controls.Add(Me.cUnitName)

        ' The funds total is right-aligned in a 150 px box that ends 5 px from the right edge.
        Me.DrawText("資金" & Globals.Economy.Funds & "エニス", Me.Size.Width - 155, Me.Size.Height - 55, 150, 25, Color.White, StringAlignment.Far, StringAlignment.Center, True)
    End Sub

    Private Sub cList_MouseLeft() Handles cList.MouseLeft
        ' Clears the whole 250×500 panel at (600, 50) and redraws the checked recipe, so a hover
        ' preview reverts to the selection or to an empty panel.
        Me.DrawBackgroundPart(600, 50, 250, 500)
        If Me.cUnitID > 0 Then Me.drawUnitDetail(Me.cUnitID)
        Me.Display.Refresh()
    End Sub

    Private Sub drawUnitDetail(ByVal UnitID As Integer)
        Dim n, ItemY, chip_x, Value As Integer
        ' The returned settings supply two item icon indices (Height and Depth) and four flags
        ' that choose extra icons.
        Dim unitClass As ModeSettings = Globals.Party.GetArea(UnitID)
        Me.DrawBackgroundPart(600, 50, 250, 500)
        Dim chip_y As Integer
        Globals.Economy.TryGetIconPosition("ユニット", UnitID, chip_y, chip_x)
        ' Unit icons are 70 px cells and item icons are 50 px cells; the lookup writes the row to
        ' chip_y and the column to chip_x.
        Me.DrawImageLayer(Globals.Images.GetImage("ユニット一覧"), 600, 50, chip_x * cUnit_W, chip_y * cUnit_W, cUnit_W, cUnit_W, True)
        Globals.Economy.TryGetIconPosition("アイテム", unitClass.Height, chip_y, chip_x)
        Me.DrawImageLayer(Globals.Images.GetImage("アイテム一覧"), 600, 130, chip_x * cItem_W, chip_y * cItem_W, cItem_W, cItem_W, True)
        Globals.Economy.TryGetIconPosition("アイテム", unitClass.Depth, chip_y, chip_x)
        Me.DrawImageLayer(Globals.Images.GetImage("アイテム一覧"), 650, 130, chip_x * cItem_W, chip_y * cItem_W, cItem_W, cItem_W, True)

        ' Flag icons fill a two-column grid below the first item row: an even n starts a new row
        ' 50 px lower, and n Mod 2 picks x 600 or 650.
        ItemY = 130
        n = 0
        If unitClass.IsActive Then
            If n Mod 2 = 0 Then ItemY += 50
            Globals.Economy.TryGetIconPosition("アイテム", 12, chip_y, chip_x)
            Me.DrawImageLayer(Globals.Images.GetImage("アイテム一覧"), 600 + (n Mod 2) * cItem_W, ItemY, chip_x * cItem_W, chip_y * cItem_W, cItem_W, cItem_W, True)
            n += 1
        End If
        If unitClass.IsEnabled Then
            If n Mod 2 = 0 Then ItemY += 50
            Globals.Economy.TryGetIconPosition("アイテム", 9, chip_y, chip_x)
            Me.DrawImageLayer(Globals.Images.GetImage("アイテム一覧"), 600 + (n Mod 2) * cItem_W, ItemY, chip_x * cItem_W, chip_y * cItem_W, cItem_W, cItem_W, True)
            n += 1
        End If
        If unitClass.IsLocked Then
            If n Mod 2 = 0 Then ItemY += 50
            Globals.Economy.TryGetIconPosition("アイテム", 11, chip_y, chip_x)
            Me.DrawImageLayer(Globals.Images.GetImage("アイテム一覧"), 600 + (n Mod 2) * cItem_W, ItemY, chip_x * cItem_W, chip_y * cItem_W, cItem_W, cItem_W, True)
            n += 1
        End If
        If unitClass.IsVisible Then
            If n Mod 2 = 0 Then ItemY += 50
            Globals.Economy.TryGetIconPosition("アイテム", 10, chip_y, chip_x)
            Me.DrawImageLayer(Globals.Images.GetImage("アイテム一覧"), 600 + (n Mod 2) * cItem_W, ItemY, chip_x * cItem_W, chip_y * cItem_W, cItem_W, cItem_W, True)
            n += 1
        End If
        ' The last icon is always drawn in the next slot. With IsActive and IsLocked set, n=0 goes
        ' to (600,180), n=1 to (650,180) and the last icon to (600,230); with no flags the last
        ' icon goes to (600,180).
        If n Mod 2 = 0 Then ItemY += 50
        Globals.Economy.TryGetIconPosition("アイテム", 13, chip_y, chip_x)
        Me.DrawImageLayer(Globals.Images.GetImage("アイテム一覧"), 600 + (n Mod 2) * cItem_W, ItemY, chip_x * cItem_W, chip_y * cItem_W, cItem_W, cItem_W, True)

        Value = Globals.Party.GetRecipeStat(UnitID, MovieRecord.MovieAttribute.Duration)
        ' The funds line is placed 70 px below the last icon row, e.g. at y 300 when the icons end
        ' at 230; it is white with before and after amounts, or red with only the current funds
        ' when the price exceeds them.
        ItemY += 70
        If Value <= Globals.Economy.Funds Then
            Me.DrawText("資金 " & Globals.Economy.Funds & "⇒" & Globals.Economy.Funds - Value, 600, ItemY, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)
        Else
            Me.DrawText("資金 " & Globals.Economy.Funds, 600, ItemY, 200, 25, Color.Red, StringAlignment.Near, StringAlignment.Center, True)
        End If

        Me.Display.Refresh()
    End Sub

    Private Sub hire() Handles MyBase.Confirmed
        ' Uses the cUnitID that cList_RowSelected left.
        Dim cUnit As Unit = Globals.Party.CreateAdventurerFromRecipe(Me.cUnitID)
        Globals.Sounds.Play("coin")
        With cUnit
            .Name = Me.cUnitName.Text
            ' Name and new Id are set before the unit is added.
            .Id = Globals.Party.NextFreeAdventurerId()
        End With
        Globals.Party.AddAdventurer(cUnit)
        ' Funds are deducted after the unit is added, using the same Duration stat that
        ' cList_RowSelected compared with funds; population then drops by one per hire.
        Globals.Economy.RemoveFunds(Globals.Party.GetRecipeStat(Me.cUnitID, MovieRecord.MovieAttribute.Duration))
        Globals.Economy.DecrementPopulation()
    End Sub

    Private Sub cUnitName_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles cUnitName.Leave
        ' Leaving the box after clearing it restores the default name.
        If Me.cUnitName.Text = "" Then Me.cUnitName.Text = "ロンデール兵" & Globals.Party.GetRecruitedCount()
    End Sub

    Private Sub cUnitName_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cUnitName.TextChanged
        ' Truncating reassigns Text, which raises TextChanged again; that second call sees eight
        ' characters and stops. A pasted 10-character name keeps its first 8 UTF-16 chars.
        If Me.cUnitName.Text.Count > 8 Then Me.cUnitName.Text = Me.cUnitName.Text.Substring(0, 8)
    End Sub

    Private Sub cList_SoundRequested(ByVal n As String) Handles cList.SoundRequested
        Globals.Sounds.Play(n)
    End Sub

    Private Sub cList_RowHovered(ByVal Index As Integer, ByVal n As Integer) Handles cList.RowHovered
        ' Preview only; CInt throws if the ID text is not numeric.
        Dim c As Integer = CInt(Me.cList.GetCellText(Index, "ID"))
        Me.drawUnitDetail(c)
    End Sub

    Private Sub cList_RowSelected(ByVal Index As Integer, ByVal n As Integer) Handles cList.RowSelected
        If Me.cList.IsRowChecked(Index) Then
            Me.cUnitID = CInt(Me.cList.GetCellText(Index, "ID"))
            ' OK is enabled only when funds are at least the price, e.g. a price of 300 with 250
            ' funds keeps it disabled.
            If Globals.Economy.Funds >= Globals.Party.GetRecipeStat(Me.cUnitID, MovieRecord.MovieAttribute.Duration) Then
                Me.OkEnabled = True
            Else
                Me.OkEnabled = False
            End If
        Else
            ' Unchecking clears the selection, so cList_MouseLeft leaves the panel empty.
            Me.cUnitID = 0
            Me.OkEnabled = False
        End If
    End Sub

End Class
