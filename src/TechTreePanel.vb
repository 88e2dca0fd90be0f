''' <summary>
''' Technology-tree screen. Items are numbered 1 to 52, and 0 in mHoveredItemID means no item is
''' hovered.
''' </summary>
Public Class TechTreePanel
    Public Event ReturnRequested As ReturnHandler

    Private WithEvents Disp As PictureBox
    Private WithEvents pbTips As PictureBox
    Private WithEvents cmdReturn As GraphicalLabel

    ''' <summary>
    ''' The tip box is 200 by 100 pixels: a 20-pixel line for the two effect values and an 80-pixel
    ''' area for the description text below it.
    ''' </summary>
    Private Const cTips幅 As Integer = 200
    Private Const cTips高さ As Integer = 100

    Private Const cGridTop As Integer = 34
    Private Const cGridLeft As Integer = 70

    ''' <summary>
    ''' Spacing between grid cells, not the drawn size: each icon is 100 by 25 and placed every 200
    ''' pixels across and 35 down, so neighbouring icons have gaps and hit tests use the icon size.
    ''' </summary>
    Private Const cIconサイズ幅 As Integer = 200
    Private Const cIconサイズ高 As Integer = 35

    Private Const cIconBitMap幅 As Integer = 100
    Private Const cIconBitMap高 As Integer = 25

    ''' <summary>
    ''' Set back to 0 by RedrawTree, because that redraw replaces any hover highlight with each
    ''' item's real state.
    ''' </summary>
    Private mHoveredItemID As Integer

    ''' <summary>
    ''' The background's own pixels for the strip at (5, 550), 950 by 44, are drawn over it before
    ''' the queue summary text, so the previous summary is erased rather than overdrawn.
    ''' </summary>
    Private Sub extsubSetInformation(ByVal g As Graphics)

        Dim lcyFont As New Font("MS UI Gothic", 14)
        Dim lcsbrs As New SolidBrush(Color.Black)
        Dim lcrSenkei As New RectangleF
        Dim lcsfm As New StringFormat
        lcsfm.Alignment = StringAlignment.Near
        lcsfm.LineAlignment = StringAlignment.Near

        Dim lcsInfo As String

        lcrSenkei.Size = New Size(950, 44)
        lcrSenkei.Location = New PointF(5, 550)

        lcsInfo = Globals.World.GetQueueSummary()

        g.DrawImage(Globals.Images.GetImage("技術ツリー"), 5, 550, New Rectangle(5, 550, 950, 44), GraphicsUnit.Pixel)

        g.DrawString(lcsInfo, lcyFont, lcsbrs, lcrSenkei, lcsfm)

        lcyFont.Dispose()
        lcsbrs.Dispose()
        lcsfm.Dispose()

    End Sub
    ''' <summary>
    ''' The sprite sheet has one 25-pixel row per state: state 2 uses source rectangle (0, 50, 100,
    ''' 25) and black text, and other states use white text. Unknown states fall back to the row at
    ''' 0.
    ''' </summary>
    Private Sub extsubDrawTechItemName(ByVal g As Graphics, ByVal itemId As Integer, ByVal state As Integer)

        Dim lcyFont As New Font("MS UI Gothic", 14)
        Dim lcsbrs As SolidBrush
        Dim lcIcopRect As Rectangle
        Dim lcd_pos_x As Integer
        Dim lcd_pos_y As Integer
        Dim lcrectSenkei As New RectangleF
        Dim lcsfm As New StringFormat
        lcsfm.Alignment = StringAlignment.Center
        lcsfm.LineAlignment = StringAlignment.Center

        lcrectSenkei.Size = New Size(cIconBitMap幅, cIconBitMap高)
        lcIcopRect = New Rectangle
        lcIcopRect.Width = cIconBitMap幅
        lcIcopRect.Height = cIconBitMap高

        Select Case state
            Case 0
                lcIcopRect.Location = New Point(0, 0)
                lcsbrs = New SolidBrush(Color.White)

            Case 1  '研究中
                lcIcopRect.Location = New Point(0, cIconBitMap高 * 1)
                lcsbrs = New SolidBrush(Color.White)

            Case 2  '研究済
                lcIcopRect.Location = New Point(0, cIconBitMap高 * 2)
                lcsbrs = New SolidBrush(Color.Black)

            Case 3  '研究不能
                lcIcopRect.Location = New Point(0, cIconBitMap高 * 3)
                lcsbrs = New SolidBrush(Color.White)

            Case Else
                lcsbrs = New SolidBrush(Color.White)
                lcIcopRect.Location = New Point(0, 0)
        End Select

        ' The two output arguments give the item's row and then column. Column 2, row 3 places the
        ' icon at x = 70 + 2*200 = 470 and y = 34 + 3*35 = 139.
        Globals.World.GetTechCost(itemId, lcd_pos_y, lcd_pos_x)

        g.DrawImage(Globals.Images.GetImage("技術ツリー用イメージ"), cGridLeft + lcd_pos_x * cIconサイズ幅, cGridTop + lcd_pos_y * cIconサイズ高, lcIcopRect, GraphicsUnit.Pixel)

        lcrectSenkei.Location = New PointF(cGridLeft + lcd_pos_x * cIconサイズ幅, cGridTop + lcd_pos_y * cIconサイズ高)
        g.DrawString(Globals.World.GetTechName(itemId), lcyFont, lcsbrs, lcrectSenkei, lcsfm)

        lcyFont.Dispose()
        lcsbrs.Dispose()
        lcsfm.Dispose()

    End Sub


    ''' <summary>
    ''' Redraws all 52 items and the summary strip on the shared bitmap, then enables Disp so mouse
    ''' handling starts; the constructor leaves it disabled.
    ''' </summary>
    Public Sub RedrawTree()
        Dim lcGrap As Graphics
        lcGrap = Graphics.FromImage(Disp.Image)
        For liIndex As Integer = 1 To 52
            extsubDrawTechItemName(lcGrap, liIndex, Globals.World.GetTechStatus(liIndex))
        Next liIndex
        extsubSetInformation(lcGrap)
        lcGrap.Dispose()
        Disp.Refresh()
        Me.Disp.Enabled = True
        Me.Disp.BringToFront()
        mHoveredItemID = 0
    End Sub

    Public Sub New(ByVal ownerForm As Form)

        ' Each construction step is logged only when Globals.IsReady is true.
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Disp作成")
        Disp = New PictureBox

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "BitMap作成")
        ' The backing bitmap is the owner form's size, and Disp.Image keeps this bitmap for every
        ' later drawing call.
        Dim lcIn As New Bitmap(ownerForm.Width, ownerForm.Height)

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "画像のResolution処理")
        lcIn.SetResolution(96.012, 96.012)

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Tip用BitMap作成")
        Dim lcTips As New Bitmap(cTips幅, cTips高さ)

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Graphics作成")
        Dim lcGrap As Graphics = Graphics.FromImage(lcIn)

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "技術ツリーDraw")
        lcGrap.DrawImage(Globals.Images.GetImage("技術ツリー"), 0, 0, New Rectangle(0, 0, lcIn.Width, lcIn.Height), GraphicsUnit.Pixel)

        lcGrap.Dispose()

        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(ownerForm.Width, ownerForm.Height)
            .Image = lcIn
            .Enabled = False
            .Visible = True
        End With


        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Disp登録")
        ownerForm.Controls.Add(Me.Disp)

        Me.pbTips = New PictureBox
        With Me.pbTips
            .Size = New Size(cTips幅, cTips高さ)
            .Image = lcTips
            .Enabled = False
            .Visible = False
        End With
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Tip登録")

        ' pbTips is a child of Disp, so the location set in Disp_MouseMove is in Disp's
        ' coordinates.
        Me.Disp.Controls.Add(Me.pbTips)

        Me.cmdReturn = New GraphicalLabel(New Point(950, 550), New Size(cIconBitMap幅, cIconBitMap高))
        With cmdReturn
            .FontSize = 14
            ' The button is handed the same bitmap that Disp displays.
            .SetImage(Disp.Image)
            .Caption = "戻る"
            .ToggleEnabled = False
        End With
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Return登録")

        Me.Disp.Controls.Add(Me.cmdReturn)

    End Sub


    Private Sub cmdReturn_Click() Handles cmdReturn.LeftClicked
        ' Disp is disabled after the event is raised, so hovering and clicking stop until
        ' RedrawTree enables it again.
        RaiseEvent ReturnRequested()
        Disp.Enabled = False
    End Sub

    Private Sub Disp_MouseMove(sender As Object, e As MouseEventArgs) Handles Disp.MouseMove
        Dim lca_pos_x As Integer
        Dim lca_pos_y As Integer
        Dim liSelectItem As Integer
        liSelectItem = 0

        ' The hit test uses strict comparisons against the 100 by 25 icon, so border pixels miss,
        ' and the first matching item in ID order wins.
        For liIndex As Integer = 1 To 52
            Globals.World.GetTechCost(liIndex, lca_pos_y, lca_pos_x)
            If (e.X > cGridLeft + lca_pos_x * cIconサイズ幅) AndAlso (e.X < cGridLeft + lca_pos_x * cIconサイズ幅 + cIconBitMap幅) AndAlso (e.Y > cGridTop + lca_pos_y * cIconサイズ高) AndAlso (e.Y < cGridTop + lca_pos_y * cIconサイズ高 + cIconBitMap高) Then
                liSelectItem = liIndex
                Exit For
            End If
        Next liIndex
        ' Nothing is redrawn while the pointer stays on the same item or on empty space.
        If mHoveredItemID = liSelectItem Then
            Exit Sub
        End If
        Dim lcGrap As Graphics = Graphics.FromImage(Disp.Image)

        If liSelectItem = 0 Then
            ' mHoveredItemID is above 0 here, because equal zeros already exited above.
            extsubDrawTechItemName(lcGrap, mHoveredItemID, Globals.World.GetTechStatus(mHoveredItemID))
            pbTips.Visible = False
        Else
            If mHoveredItemID > 0 Then
                extsubDrawTechItemName(lcGrap, mHoveredItemID, Globals.World.GetTechStatus(mHoveredItemID))
            End If
            ' The hovered item is drawn with the state-2 sprite row and black text as its
            ' highlight, whatever its real state is.
            extsubDrawTechItemName(lcGrap, liSelectItem, 2)

            Dim liTipsX As Integer
            ' The coordinates left by the loop belong to the hit item here because the loop exited
            ' on it. Columns 0 to 3 put the tip to the right, for example column 1 at
            ' 70+200+100+20 = 390. Later columns put it to the left, for example column 4 at
            ' 70+800-200-20 = 650.
            If lca_pos_x < 4 Then
                liTipsX = cGridLeft + lca_pos_x * cIconサイズ幅 + cIconBitMap幅 + 20
            Else
                liTipsX = cGridLeft + lca_pos_x * cIconサイズ幅 - cTips幅 - 20
            End If
            Dim liTipsY As Integer = cGridTop + lca_pos_y * cIconサイズ高
            ' Clamping at 450 keeps the 100-pixel tip from extending past y = 550, where the
            ' summary strip and return button start.
            If liTipsY > 450 Then
                liTipsY = 450
            End If
            Me.pbTips.Location = New Point(liTipsX, liTipsY)
            ' The tip bitmap is prepared from the area of Disp.Image where the tip will sit, using
            ' black and 50, before its white text is drawn.
            Helpers.ApplyAlphaMatrix(Disp.Image, pbTips.Image, New Point(liTipsX, liTipsY), New Size(cTips幅, cTips高さ), Color.Black, 50)

            Dim Tips_Graphics As Graphics = Graphics.FromImage(pbTips.Image)
            Dim lcFont As New Font("MS UI Gothic", 14)
            Dim lcbrs As New SolidBrush(Color.White)
            Dim lcsfm As New StringFormat
            lcsfm.Alignment = StringAlignment.Near
            lcsfm.LineAlignment = StringAlignment.Near
            Dim lcrSenkei As New RectangleF(0, 0, cTips幅, 20)
            Tips_Graphics.DrawString(Globals.World.GetTechEffect(liSelectItem, LimitedSession.LimitedField.Slot10) & " / " & Globals.World.GetTechEffect(liSelectItem, LimitedSession.LimitedField.Slot3), lcFont, lcbrs, lcrSenkei, lcsfm)
            lcrSenkei = New RectangleF(0, 20, cTips幅, 80)
            Tips_Graphics.DrawString(Globals.Economy.FindChoiceText(1, liSelectItem), lcFont, lcbrs, lcrSenkei, lcsfm)

            Tips_Graphics.Dispose()
            lcsfm.Dispose()
            lcbrs.Dispose()
            lcFont.Dispose()

            Me.pbTips.Visible = True
        End If
        ' This is recorded after drawing, because both branches above need the previous ID to
        ' restore the previous item.
        mHoveredItemID = liSelectItem
        lcGrap.Dispose()
        Disp.Refresh()
    End Sub

    Private Sub Disp_MouseUp(sender As Object, e As MouseEventArgs) Handles Disp.MouseUp
        ' Clicks on empty space or on a researched item change nothing and skip the redraw.
        If mHoveredItemID <= 0 Then Exit Sub
        If Globals.World.IsTechResearched(mHoveredItemID) Then Exit Sub

        ' Left adds the item to the queue and right removes it. Other buttons change nothing but
        ' still fall through to the redraw.
        If e.Button = MouseButtons.Left Then
            Globals.World.QueueTech(mHoveredItemID)
        ElseIf e.Button = MouseButtons.Right Then
            Globals.World.DequeueTech(mHoveredItemID)
        End If

        ' Every item is drawn with its real state, which removes the hover highlight. Because
        ' mHoveredItemID is kept, the highlight returns only after the pointer moves to another
        ' item or off the items.
        Dim lcGrap As Graphics = Graphics.FromImage(Disp.Image)

        For liIndex As Integer = 1 To 52
            extsubDrawTechItemName(lcGrap, liIndex, Globals.World.GetTechStatus(liIndex))
        Next liIndex
        ' The summary strip is redrawn because the queue may have changed.
        extsubSetInformation(lcGrap)
        lcGrap.Dispose()
        Disp.Refresh()
    End Sub

    ''' <summary>
    ''' Passes the name the button requests straight to the sound player.
    ''' </summary>
    Private Sub cmdReturn_SoundRequested(ByVal szname As String) Handles cmdReturn.SoundRequested
        Globals.Sounds.Play(szname)
    End Sub

    Public Delegate Sub ReturnHandler()
End Class
