Public Class GraphicalGrid
    ''' <summary>
    ''' Raised by a click on a data row with the row's data index in the current scroll and sort
    ''' order and the hovered column; with a check column it follows the check change.
    ''' </summary>
    Public Event RowSelected As RowSelectedHandler
    ''' <summary>
    ''' Raised when the pointer moves onto a different display row and after each wheel scroll, with
    ''' the data index now under the pointer.
    ''' </summary>
    Public Event RowHovered As RowHoverHandler
    ''' <summary>
    ''' Raised only when the pointer leaves the data area or the control while a data row, display
    ''' row above 0, was hovered.
    ''' </summary>
    Public Event MouseLeft As MouseLeaveHandler
    ''' <summary>
    ''' Raised only after a header sort in single-check mode, giving the new index of the checked
    ''' row.
    ''' </summary>
    Public Event RowChecked As RowCheckedHandler
    ''' <summary>
    ''' Carries "sort" after a header sort and "scroll" after a wheel step or a drag that changed
    ''' the scroll offset.
    ''' </summary>
    Public Event SoundRequested As SoundHandler

    ''' <summary>
    ''' A Structure held in a field, so nested members such as state.ScrollStyle.Width are assigned
    ''' in place; exposing it through a property or copying it to a local would make such
    ''' assignments act on a copy or fail to compile.
    ''' </summary>
    Private state As GridState
    ''' <summary>
    ''' Entries are fetched with the key "header" &amp; (column + 1), so the caller must have added
    ''' them under exactly those keys; GetCellText instead walks them in collection order.
    ''' </summary>
    Private Header As Microsoft.VisualBasic.Collection                'データを含まないヘッダ部
    ''' <summary>
    ''' The caller's ArrayList itself is kept, not a copy, so a header sort reorders the caller's
    ''' list and every row index handed out by events or CellData refers to the order at that
    ''' moment.
    ''' </summary>
    Private dt As System.Collections.ArrayList     'データの中味

    ''' <summary>
    ''' Sort column state handed to each new RecordComparer on a header click; LoadData resets it
    ''' whenever new data arrives.
    ''' </summary>
    Private sorting As Helpers.SortState = New Helpers.SortState

    ''' <summary>
    ''' Default layout and styles, applied only by the constructor that takes a location. With a row
    ''' height of 20 and 21 display rows including the one header row, at most 20 data rows show and
    ''' the table is 21 × 20 = 420 pixels tall.
    ''' </summary>
    Private Sub SetColor()
        state.RowHeight = 20
        state.MaxDisplayRows = 21
        state.HeaderRowCount = 1
        state.CheckMode = False
        state.SelectionColor = Color.Gold
        state.CellFontSize = 12
        state.HeaderTextColor = Color.White
        state.HeaderFontSize = 12
        state.SortEnabled = True
        state.ShadeStyle.ShadeColor = Color.Black
        state.ShadeStyle.ShadeAlpha = 50
        state.LineStyle.BorderColor = Color.Gold
        state.LineStyle.LineWidth = 1
        state.LineStyle.LightColor = Color.White
        state.LineStyle.DarkColor = Color.Black
        state.HighlightStyle.HighlightColor = Color.SeaGreen
        state.HighlightStyle.HighlightAlpha = 50
        ' Each wheel event moves Step rows, since the wheel handler looks only at the sign of
        ' Delta.
        state.ScrollStyle.Step = 1
        state.ScrollStyle.Width = 20
        state.ScrollStyle.BorderWidth = 1
        state.ScrollStyle.Color = Color.Gold
    End Sub

    ''' <summary>
    ''' Returns the display bitmap object itself, so later hover frames, scrolling and cell updates
    ''' keep drawing onto what the caller holds.
    ''' </summary>
    Public ReadOnly Property Snapshot() As Bitmap
        Get
            Return CType(DisplayBox.Image, Bitmap)
        End Get
    End Property

    Public Property LightLineColor() As Color
        Get
            Return state.LineStyle.LightColor
        End Get
        Set(ByVal value As Color)
            state.LineStyle.LightColor = value
        End Set
    End Property

    Public Property DarkLineColor() As Color
        Get
            Return state.LineStyle.DarkColor
        End Get
        Set(ByVal value As Color)
            state.LineStyle.DarkColor = value
        End Set
    End Property

    Public Property ScrollBarWidth() As Integer
        Get
            Return state.ScrollStyle.Width
        End Get
        Set(ByVal value As Integer)
            state.ScrollStyle.Width = value
        End Set
    End Property

    Public Property ScrollBarBorderWidth() As Integer
        Get
            Return state.ScrollStyle.BorderWidth
        End Get
        Set(ByVal value As Integer)
            state.ScrollStyle.BorderWidth = value
        End Set
    End Property

    Public Property ScrollBarStep() As Integer
        Get
            Return state.ScrollStyle.Step
        End Get
        Set(ByVal value As Integer)
            state.ScrollStyle.Step = value
        End Set
    End Property

    Public Property ScrollBarColor() As Color
        Get
            Return state.ScrollStyle.Color
        End Get
        Set(ByVal value As Color)
            state.ScrollStyle.Color = value
        End Set
    End Property

    ''' <summary>
    ''' Counts the header row too, because LoadData compares it with data rows plus HeaderRowCount.
    ''' Only LoadData reads it, so a change shows after the next load.
    ''' </summary>
    Public Property MaxDisplayRows() As Integer
        Get
            Return state.MaxDisplayRows
        End Get
        Set(ByVal value As Integer)
            state.MaxDisplayRows = value
        End Set
    End Property

    ''' <summary>
    ''' Hit testing and every draw routine read it directly, but the control size, buffers and
    ''' bitmap are sized by LoadData, so changing it without reloading puts drawn rows and pointer
    ''' rows out of step with the bitmap.
    ''' </summary>
    Public Property RowHeight() As Integer
        Get
            Return state.RowHeight
        End Get
        Set(ByVal value As Integer)
            state.RowHeight = value
        End Set
    End Property

    ''' <summary>
    ''' False means single-check: a click moves the one "1" mark to the clicked row and tracks it in
    ''' SelectedRow. True lets each row's check cell toggle on its own, and SelectedRow is then not
    ''' maintained.
    ''' </summary>
    Public Property CheckMode() As Boolean
        Get
            Return state.CheckMode
        End Get
        Set(ByVal value As Boolean)
            state.CheckMode = value
        End Set
    End Property

    ''' <summary>
    ''' Read on every cell text draw, so a change shows on the next repaint of a row.
    ''' </summary>
    Public Property CellFontSize() As Integer
        Get
            Return state.CellFontSize
        End Get
        Set(ByVal value As Integer)
            state.CellFontSize = value
        End Set
    End Property

    Public Property HeaderFontSize() As Integer
        Get
            Return state.HeaderFontSize
        End Get
        Set(ByVal value As Integer)
            state.HeaderFontSize = value
        End Set
    End Property

    Public Property HeaderTextColor() As Color
        Get
            Return state.HeaderTextColor
        End Get
        Set(ByVal value As Color)
            state.HeaderTextColor = value
        End Set
    End Property

    Public Property SelectionColor() As Color
        Get
            Return state.SelectionColor
        End Get
        Set(ByVal value As Color)
            state.SelectionColor = value
        End Set
    End Property

    ''' <summary>
    ''' Read at click time, so turning it off stops header sorting at once.
    ''' </summary>
    Public Property SortEnabled() As Boolean
        Get
            Return state.SortEnabled
        End Get
        Set(ByVal value As Boolean)
            state.SortEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Used only while no back image has been given through SetScrollBarImage.
    ''' </summary>
    Public Property ScrollBarBackColor() As Color
        Get
            Return state.ScrollState.BackColor
        End Get
        Set(ByVal value As Color)
            state.ScrollState.BackColor = value
        End Set
    End Property

    ''' <summary>
    ''' DrawScrollBar copies the top-left part of this bitmap, sized like the thumb, onto the thumb
    ''' without scaling; passing Nothing returns to the plain BackColor on the next LoadData.
    ''' </summary>
    Public Sub SetScrollBarImage(ByRef bmp As Bitmap)
        state.ScrollState.BackImage = bmp
    End Sub

    ''' <summary>
    ''' Shade colour and alpha reach Helpers.ApplyAlphaMatrix only during LoadData.
    ''' </summary>
    Public Property ShadeAlpha() As Integer
        Get
            Return state.ShadeStyle.ShadeAlpha
        End Get
        Set(ByVal value As Integer)
            state.ShadeStyle.ShadeAlpha = value
        End Set
    End Property

    Public Property HighlightColor() As Color
        Get
            Return state.HighlightStyle.HighlightColor
        End Get
        Set(ByVal value As Color)
            state.HighlightStyle.HighlightColor = value
        End Set
    End Property

    ''' <summary>
    ''' Highlight colour and alpha only affect the buffer that Bar gauges are filled from, which is
    ''' built during LoadData.
    ''' </summary>
    Public Property HighlightAlpha() As Integer
        Get
            Return state.HighlightStyle.HighlightAlpha
        End Get
        Set(ByVal value As Integer)
            state.HighlightStyle.HighlightAlpha = value
        End Set
    End Property

    Public Property ShadeColor() As Color
        Get
            Return state.ShadeStyle.ShadeColor
        End Get
        Set(ByVal value As Color)
            state.ShadeStyle.ShadeColor = value
        End Set
    End Property

    Public Property GridBorderColor() As Color
        Get
            Return state.LineStyle.BorderColor
        End Get
        Set(ByVal value As Color)
            state.LineStyle.BorderColor = value
        End Set
    End Property

    ''' <summary>
    ''' Zero makes DrawBoundaryLine skip all cell lines; the width also offsets the hover frame from
    ''' the row's left and top edges.
    ''' </summary>
    Public Property GridLineWidth() As Integer
        Get
            Return state.LineStyle.LineWidth
        End Get
        Set(ByVal value As Integer)
            state.LineStyle.LineWidth = value
        End Set
    End Property

#Region "Constructers"
    ''' <summary>
    ''' Leaves state at its zero values, without SetColor and without placing ScrollBox inside
    ''' DisplayBox, so row height and display rows are 0 and no background image is held.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Filler is kept as the background that both tint buffers are made from; it is passed to
    ''' Helpers.ApplyAlphaMatrix together with the control's Location and Size on every LoadData.
    ''' </summary>
    Public Sub New(ByVal LocationPoint As Point, ByRef Filler As Bitmap)
        InitializeComponent()

        Me.Location = LocationPoint
        state.BackgroundImage = Filler

        ' The thumb becomes a child of DisplayBox, so the positions DrawScrollBar and the scroll
        ' handlers give it are in DisplayBox pixels, the same space DisplayBox.PointToClient
        ' returns during a drag.
        Me.DisplayBox.Controls.Add(Me.ScrollBox)

        SetColor()
    End Sub
#End Region

    ''' <summary>
    ''' Maps a visible data row (0 = first data row on screen, header excluded) and a column to the
    ''' cell's inner rectangle, one pixel inside the grid lines on every side. With RowHeight 20,
    ''' one header row, visibleRow 2, ColumnEdges(1) = 80 and a 60-wide column 1, the result is at
    ''' (81, 61), size 58 × 18. In "header" &amp; col + 1 the addition binds tighter than &amp;, so
    ''' column 1 reads key "header2".
    ''' </summary>
    Private Function GridCellArea(ByVal visibleRow As Integer, ByVal col As Integer) As Rectangle
        Dim Place As New Rectangle
        Dim Hdr As Helpers.HeaderEntry
        '横位置
        Place.Location = New System.Drawing.Point(state.ColumnEdges(col) + 1, (visibleRow + state.HeaderRowCount) * state.RowHeight _
                + 1)            'Y軸
        '横幅
        Hdr = CType(Me.Header.Item("header" & col + 1), Helpers.HeaderEntry)
        Place.Size = New System.Drawing.Size(Hdr.ColumnWidth - 2, state.RowHeight - 2) 'Width Height
        Return Place
    End Function

    ''' <summary>
    ''' Replaces the data and rebuilds scroll and hover state, display height, column edges, size,
    ''' both tint buffers, the static drawing and the visible rows. It must run before any other
    ''' drawing member, since they all use the buffers, ColumnEdges and DisplayRows set here.
    ''' </summary>
    Public Sub LoadData(ByRef Headers As Microsoft.VisualBasic.Collection, ByRef Rows As System.Collections.ArrayList)
        Me.Header = Headers
        Me.dt = Rows
        ' An empty list gives -1, which the sizing below turns into a grid of header rows only.
        state.MaxRowIndex = Me.dt.Count - 1      'データ行数
        state.MaxColumnIndex = Header.Count - 1
        state.RowAnchor = 0
        state.ColumnAnchor = 0
        state.SelectedRow = -1
        state.HoverRow = -1
        state.ScrollOffset = 0
        state.PreviousScrollOffset = 0
        state.HighlightedRow = -1
        state.HasCheckColumn = False
        ' Chooses the height in rows, header included. With 21 display rows and one header row, 10
        ' data rows give 21 > 11, so DisplayRows = 11 and no scroll bar. 20 data rows fill 21 rows
        ' exactly with no bar, and 50 data rows cap at 21 and show the bar.
        If state.MaxDisplayRows > state.MaxRowIndex + state.HeaderRowCount + 1 Then
            state.DisplayRows = state.MaxRowIndex + state.HeaderRowCount + 1
            ScrollBox.Visible = False
        Else
            state.DisplayRows = state.MaxDisplayRows
            If state.DisplayRows < state.MaxRowIndex + state.HeaderRowCount + 1 Then
                ScrollBox.Visible = True
            Else
                ScrollBox.Visible = False
            End If
        End If

        state.LastVisibleColumn = -1
        state.ContentWidth = 0

        ' Element 0 is the left edge and element i the right edge of column i - 1, so there is one
        ' slot per header plus one.
        ReDim state.ColumnEdges(state.MaxColumnIndex + 1)
        state.ColumnEdges(0) = 0      ' 1列目の左x座標

        '左からx列目の場所を計算しColumnEdgesに格納
        Dim i As Integer
        ' Columns are laid out left to right by the keys "header1".."headerN", with ColumnWidth
        ' used as the column width. The first Status header ends the layout, so it and every
        ' header after it get no edge, are never drawn and cannot be hovered.
        For i = 1 To Header.Count
            Dim Hdr As Helpers.HeaderEntry = CType(Me.Header.Item("header" & i), Helpers.HeaderEntry)
            ' Edges for headers past the separator keep the 0 from ReDim, and LastVisibleColumn
            ' and ContentWidth stop growing there.
            If Hdr.Kind = Helpers.HeaderEntry.HeaderKind.Separator Then
                Exit For
            End If
            state.LastVisibleColumn += 1
            state.ContentWidth += Hdr.ColumnWidth
            state.ColumnEdges(i) = state.ContentWidth
            ' An Image header becomes the check column; if there is more than one before the
            ' separator, the last one is used.
            If Hdr.Kind = Helpers.HeaderEntry.HeaderKind.Image Then
                state.HasCheckColumn = True
                state.CheckColumn = state.LastVisibleColumn
            End If
        Next i

        ' The scroll bar sits to the right of the columns, so it widens the control but not
        ' ContentWidth.
        If ScrollBox.Visible Then
            Me.Size = New Size(state.ContentWidth + state.ScrollStyle.Width, state.DisplayRows * state.RowHeight)
        Else
            Me.Size = New Size(state.ContentWidth, state.DisplayRows * state.RowHeight)
        End If

        DisplayBox.Image = New Bitmap(Me.Size.Width, Me.Size.Height) '図形を保持するメモリ領域確保

        ' LoadData can run many times, so the previous buffer is released before a new one of the
        ' current size is made.
        If state.ShadeStyle.Buffer IsNot Nothing Then
            state.ShadeStyle.Buffer.Dispose()
        End If
        state.ShadeStyle.Buffer = New Bitmap(Me.Width, Me.Height)

        ' The shade buffer is the backdrop every repaint copies from: the background tinted with
        ' ShadeColor, with grid lines, header and scroll frame drawn on it further down.
        Call Helpers.ApplyAlphaMatrix(state.BackgroundImage, _
            state.ShadeStyle.Buffer, _
            Me.Location, _
            Me.Size, _
            state.ShadeStyle.ShadeColor, _
            state.ShadeStyle.ShadeAlpha)

        If state.HighlightStyle.HighlightBuffer IsNot Nothing Then
            state.HighlightStyle.HighlightBuffer.Dispose()
        End If
        state.HighlightStyle.HighlightBuffer = New Bitmap(Me.Width, Me.Height)

        ' The highlight buffer is the same background tinted with HighlightColor; only Bar gauges
        ' copy from it.
        Call Helpers.ApplyAlphaMatrix(state.BackgroundImage, _
            state.HighlightStyle.HighlightBuffer, _
            Me.Location, _
            Me.Size, _
            state.HighlightStyle.HighlightColor, _
            state.HighlightStyle.HighlightAlpha)

        '選択済みの行を探す
        If Not state.CheckMode AndAlso state.HasCheckColumn Then
            ' Only the first row marked "1" in the check column becomes SelectedRow. Any further
            ' marked rows keep their mark but are not tracked.
            Dim rowIdx As Integer = 0
            ' Rows are scanned in list order, so the match is the first marked row at load time,
            ' and the index holds only until the next sort.
            For Each Rw As Helpers.SortRecord In dt
                If Rw.GetCell(state.CheckColumn) = "1" Then
                    state.SelectedRow = rowIdx
                    Exit For
                End If
                rowIdx += 1
            Next
        End If

        ' A new data set starts with no sort column remembered.
        sorting.ResetSort()

        Dim g, g1 As Graphics

        ' The static parts go into the shade buffer rather than the display, so when ReDrawList
        ' restores a band from the buffer the lines, header and scroll frame come back with it.
        g = Graphics.FromImage(state.ShadeStyle.Buffer)
        DrawBoundaryLine(g)
        DrawHead(g)
        DrawScrollBar(g)
        g.Dispose()

        g1 = Graphics.FromImage(DisplayBox.Image)
        Dim rct As New Rectangle(0, 0, Me.Width, Me.Height)
        ' Copies the whole buffer, so the display starts as the static picture with no rows.
        g1.DrawImage(state.ShadeStyle.Buffer, 0, 0, rct, GraphicsUnit.Pixel)
        g1.Dispose()

        ' Draws from display row HeaderRowCount to row DisplayRows - HeaderRowCount, starting at
        ' data row 0; with one header row and 21 display rows this is ReDrawList(1, 20, 0), the 20
        ' data rows.
        Call ReDrawList(state.HeaderRowCount, state.DisplayRows - state.HeaderRowCount, 0)

        Me.Visible = True

    End Sub

    '<<< 描画部 >>>

    Private Sub ReDrawText(ByRef g As Graphics, _
        ByRef cellRect As RectangleF, ByVal str As String, ByVal ForeColor As Color, _
        ByRef strAlign As StringAlignment)
        ' Font, brush and format are built and disposed on each call; the text is centred
        ' vertically and aligned horizontally by strAlign within cellRect.
        Dim fnt As New Font(Me.Font.Name, state.CellFontSize)
        Dim SBrush As New SolidBrush(ForeColor)
        Dim SFormat As New StringFormat
        SFormat.Alignment = strAlign                         'セル中の文字列の配置
        SFormat.LineAlignment = StringAlignment.Center

        g.DrawString(str, fnt, SBrush, cellRect, SFormat)

        fnt.Dispose()
        SBrush.Dispose()
        SFormat.Dispose()
    End Sub

    ''' <summary>
    ''' The check image holds two states stacked. The top half is drawn for an unchecked cell
    ''' (DrawUncheckedImage) and the bottom half for a checked one (here). The half is centred in
    ''' Place: a 40x18 cell at (10, 21) with a 16x32 image is drawn at (22, 22), 16x16.
    ''' </summary>
    Private Sub DrawCheckedImage(ByRef g As Graphics, _
            ByRef graphicMag As Bitmap, ByRef Place As Rectangle)

        '中央寄せ
        Dim CSize As New Rectangle(((Place.Width - graphicMag.Width) / 2) + Place.Left, _
                            ((Place.Height - graphicMag.Height \ 2) / 2) + Place.Top, _
                                                                  graphicMag.Width, _
                                                                  graphicMag.Height / 2)

        'Copy rectangle
        Dim rct As New Rectangle(0, _
                                  graphicMag.Height / 2, _
                                  graphicMag.Width, _
                                  graphicMag.Height / 2)

        ' The shade buffer patch at the destination is copied first, so the half drawn earlier is
        ' erased and transparent parts of the image show the plain backdrop. The source rectangle
        ' equals the destination, because buffer and display share coordinates.
        g.DrawImage(state.ShadeStyle.Buffer, CSize.Left, CSize.Top, CSize, GraphicsUnit.Pixel)
        ' The source rectangle starting halfway down the image picks the checked half.
        g.DrawImage(graphicMag, CSize.Left, CSize.Top, rct, GraphicsUnit.Pixel)

    End Sub

    'フォーカス枠
    Private Sub DrawUncheckedImage(ByRef g As Graphics, _
            ByRef graphicMag As Bitmap, ByRef Place As Rectangle)

        '中央寄せ
        Dim CSize As New Rectangle(((Place.Width - graphicMag.Width) / 2) + Place.Left, _
                            ((Place.Height - graphicMag.Height \ 2) / 2) + Place.Top, _
                                                                  graphicMag.Width, _
                                                                  graphicMag.Height / 2)

        'Copy rectangle
        Dim rct As New Rectangle(0, _
                                  0, _
                                  graphicMag.Width, _
                                  graphicMag.Height / 2)

        ' Same erase-then-draw as DrawCheckedImage, but with the top half. The centring uses "/",
        ' whose Double result is rounded to even when stored as Integer, so a 41-wide cell at x 0
        ' with a 16-wide image starts at x 12.
        g.DrawImage(state.ShadeStyle.Buffer, CSize.Left, CSize.Top, CSize, GraphicsUnit.Pixel)
        g.DrawImage(graphicMag, CSize.Left, CSize.Top, rct, GraphicsUnit.Pixel)

    End Sub

    'cellNo以降、visibleRowsまでをデータid番目から描画する
    Private Sub ReDrawList(ByVal cellNo As Integer, ByVal visibleRows As Integer, ByVal id As Integer)
        ' Repaints display rows cellNo through visibleRows, both counted with the header as row 0,
        ' filling them with data from index id on. A single row r is redrawn with ReDrawList(r, r,
        ' id); a full page uses (HeaderRowCount, DisplayRows - HeaderRowCount, ScrollOffset).
        Dim barRctUndo As Rectangle
        Dim barRct As Rectangle
        Dim Place1 As RectangleF
        Dim g As Graphics = Graphics.FromImage(DisplayBox.Image)          '描画オブジェクトを描画先キャンパスから作成
        ' A negative start row means the target row has scrolled above the window, and nothing is
        ' drawn.
        If cellNo >= 0 Then
            ' A last row beyond DisplayRows also draws nothing.
            If visibleRows > state.DisplayRows Then
                g.Dispose()
                Return
            End If

            ' The band covers only ContentWidth, so the scroll bar area is never repainted here.
            ' Its height counts both end rows: (20 - 1 + 1) × 20 = 400 pixels for a full page.
            Dim Place As New Rectangle(0, cellNo * state.RowHeight _
                                       , state.ContentWidth _
                                       , (visibleRows - cellNo + 1) * state.RowHeight)

            ' Restoring the band from the shade buffer erases old text, images, gauges and hover
            ' frames before the rows are drawn again.
            g.DrawImage(state.ShadeStyle.Buffer _
                        , 0, cellNo * state.RowHeight _
                        , Place _
                        , GraphicsUnit.Pixel)

            Dim i As Integer = 0
            Dim fColor As Color
            Dim barWidth, barH, x, t As Integer
            Dim drawn As Integer = 0
            For Each Rw As Helpers.SortRecord In dt
                Dim Place0 As Rectangle
                ' Rows before id are only counted through i; the next visibleRows - cellNo + 1
                ' rows are drawn.
                If i >= id AndAlso drawn <= visibleRows - cellNo Then
                    For col1 As Integer = 0 To state.LastVisibleColumn
                        ' Each drawn row goes to display row cellNo + drawn, which GridCellArea
                        ' receives minus the header rows.
                        Dim Hdr As Helpers.HeaderEntry = CType(Header.Item("header" & col1 + 1), Helpers.HeaderEntry)
                        '現在描画中の表示中行から必要なデータのみ取り出す場所を指定
                        Place0 = GridCellArea(cellNo + drawn - state.HeaderRowCount, col1)

                        Select Case Hdr.Kind
                            'BitMap
                            Case Helpers.HeaderEntry.HeaderKind.Image
                                ' Any value other than "0", including "", draws the checked half.
                                If Rw.GetCell(col1) = "0" Then
                                    DrawUncheckedImage(g, Hdr.GetImage(), Place0)
                                Else
                                    DrawCheckedImage(g, Hdr.GetImage(), Place0)
                                End If
                                'Bar
                            Case Helpers.HeaderEntry.HeaderKind.ImageOverlay
                                ' The image is a vertical strip of MaxValue equal frames, and the
                                ' row's default value for the column picks one by index. A 16 × 80
                                ' image with MaxValue 5 gives 16-pixel frames, and value 2 copies
                                ' the frame starting at y 32.
                                barH = Hdr.GetImage().Height / Hdr.MaxValue
                                barRct.Location = New Point(0, barH * Rw(col1))
                                barRct.Size = New Size(Hdr.GetImage().Width, barH)
                                ' Centres the frame vertically; a frame taller than the cell
                                ' starts at the cell top.
                                t = (Place0.Height - barH) / 2
                                If t < 0 Then
                                    t = 0
                                End If

                                '横書き向き設定
                                If Hdr.Alignment = StringAlignment.Near Then
                                    x = Place0.Left
                                ElseIf Hdr.Alignment = StringAlignment.Center Then
                                    ' Centred horizontally, but never left of the cell.
                                    x = Place0.Left + (Place0.Width - Hdr.GetImage().Width) / 2
                                    If x < Place0.Left Then
                                        x = Place0.Left
                                    End If
                                Else
                                    ' Far alignment puts the image against the cell's right edge.
                                    x = Place0.Left + Place0.Width - Hdr.GetImage().Width
                                End If

                                ' barRct keeps this image's width, which the text pass below uses
                                ' to place the text beside the image.
                                g.DrawImage(Hdr.GetImage(), x, Place0.Top + t, barRct, GraphicsUnit.Pixel)
                                'Gauge
                            Case Helpers.HeaderEntry.HeaderKind.Bar
                                barRctUndo.Location = Place0.Location
                                ' The gauge width is the cell width scaled by value over (MaxValue
                                ' - SecondaryValue), clamped to 0..cell width. A 98-wide cell with
                                ' value 30 of 0..100 gives 29.4, stored as 29.
                                barWidth = Place0.Width * Rw(col1) / (Hdr.MaxValue - Hdr.SecondaryValue)
                                If barWidth > Place0.Width Then
                                    barWidth = Place0.Width
                                ElseIf barWidth < 0 Then
                                    barWidth = 0
                                End If
                                barRctUndo.Size = New Size(barWidth, Place0.Height)
                                ' Copying the matching patch of the highlight buffer fills the
                                ' gauge with the highlight tint in place, under the text drawn
                                ' next.
                                g.DrawImage(state.HighlightStyle.HighlightBuffer, barRctUndo.Left, barRctUndo.Top, barRctUndo, GraphicsUnit.Pixel)
                        End Select

                        ' The second pass writes text over whatever the first pass drew; Image
                        ' columns get no text.
                        Select Case Hdr.Kind
                            'string
                            Case Helpers.HeaderEntry.HeaderKind.Text, Helpers.HeaderEntry.HeaderKind.Bar
                                If Rw.GetCell(col1) <> "" Then
                                    Place1 = Place0

                                    ' Key "0" means the default SelectionColor; any other key is
                                    ' read as hex colour digits, so "FF0000" gives red.
                                    If Rw.GetKey(col1) = "0" Then
                                        fColor = state.SelectionColor
                                    Else
                                        fColor = System.Drawing.ColorTranslator.FromHtml("#" & Rw.GetKey(col1))
                                    End If
                                    ReDrawText(g, Place1, Rw.GetCell(col1), fColor, Hdr.CaptionAlignment)
                                End If

                                'String And Bitmap
                            Case Helpers.HeaderEntry.HeaderKind.ImageOverlay
                                ' An empty cell draws no text. With Near alignment the text starts
                                ' after the image, with Far it ends before it, and with Center it
                                ' spans the whole cell over the image.
                                If Rw.GetCell(col1) <> "" Then
                                    If Hdr.Alignment = StringAlignment.Center Then
                                        Place1 = Place0
                                    ElseIf Hdr.Alignment = StringAlignment.Near Then
                                        Dim SPoint As New Point(Place0.Left + barRct.Width, Place0.Top)
                                        Place1.Location = SPoint
                                        Dim SSize As New Size(Place0.Width - barRct.Width, Place0.Height)
                                        Place1.Size = SSize
                                    ElseIf Hdr.Alignment = StringAlignment.Far Then
                                        Dim SPoint As New Point(Place0.Left, Place0.Top)
                                        Place1.Location = SPoint
                                        Dim SSize As New Size(Place0.Width - barRct.Width, Place0.Height)
                                        Place1.Size = SSize
                                    End If

                                    If Rw.GetKey(col1) = "0" Then
                                        fColor = state.SelectionColor
                                    Else
                                        fColor = System.Drawing.ColorTranslator.FromHtml("#" & Rw.GetKey(col1))
                                    End If
                                    ReDrawText(g, Place1, Rw.GetCell(col1), fColor, Hdr.CaptionAlignment)
                                End If
                        End Select
                    Next
                    drawn += 1
                ElseIf drawn > visibleRows - cellNo Then
                    Exit For
                End If
                i += 1
            Next

            ' Refresh makes DisplayBox show the changed bitmap.
            DisplayBox.Refresh()
        End If
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the scroll frame into g, then sizes and places the thumb. It also stores TrackLength
    ''' and TopOffset for the wheel, drag and mouse-up handlers, so those values are not updated
    ''' while the bar is hidden.
    ''' </summary>
    Private Sub DrawScrollBar(ByRef g As Graphics)
        If Not ScrollBox.Visible Then
            Return
        End If

        Dim p As New Pen(state.ScrollStyle.Color, state.ScrollStyle.BorderWidth)
        Dim frame As New Rectangle(state.ContentWidth, state.HeaderRowCount * state.RowHeight, _
                                   state.ScrollStyle.Width - 1, (state.DisplayRows - state.HeaderRowCount) * state.RowHeight - 1)
        g.DrawRectangle(p, frame)
        p.Dispose()

        'スクロールバー用の位置設定
        Dim ratio As Single = CSng((state.DisplayRows - state.HeaderRowCount) / (state.MaxRowIndex + 1))
        Dim bmp As Bitmap
        Dim sg As Graphics
        Dim rct As Rectangle
        ' The thumb starts at the top of the track, inset by the border width.
        ScrollBox.Location = New Point(state.ContentWidth + state.ScrollStyle.BorderWidth, _
                                       state.HeaderRowCount * state.RowHeight + state.ScrollStyle.BorderWidth)
        ' A thumb under 10 pixels is held at 10 and ScrollRatio uses its own row count; 2000 rows
        ' would otherwise give 3.99 pixels.
        If frame.Height * ratio < 10 Then
            ScrollBox.Size = New Size(state.ScrollStyle.Width - state.ScrollStyle.BorderWidth * 2, 10)
            state.ScrollRatio = (frame.Height - ScrollBox.Height) / (state.MaxRowIndex - 2)
        Else
            ScrollBox.Size = New Size(state.ScrollStyle.Width - state.ScrollStyle.BorderWidth * 2, CInt(frame.Height * ratio))
            state.ScrollRatio = (frame.Height - ScrollBox.Height) / (state.MaxRowIndex + 1 - (state.DisplayRows - state.HeaderRowCount) + 1)
        End If

        If state.ScrollState.BackImage Is Nothing Then
            ScrollBox.BackColor = state.ScrollState.BackColor
        Else
            ' The old thumb image is released because each LoadData makes a new one at the current
            ' size.
            If ScrollBox.Image IsNot Nothing Then ScrollBox.Image.Dispose()
            bmp = New Bitmap(ScrollBox.Width, ScrollBox.Height)
            ScrollBox.Image = bmp
            sg = Graphics.FromImage(ScrollBox.Image)
            rct = New Rectangle(0, 0, ScrollBox.Width, ScrollBox.Height)
            sg.DrawImage(state.ScrollState.BackImage, 0, 0, rct, GraphicsUnit.Pixel)
            sg.Dispose()
        End If

        ' TrackLength is the inner height the thumb moves in and TopOffset its top at offset 0;
        ' with 20 data rows of 20 pixels, one header row and border 1 they are 398 and 21.
        state.ScrollStyle.TrackLength = (state.DisplayRows - state.HeaderRowCount) * state.RowHeight - state.ScrollStyle.BorderWidth * 2
        state.ScrollStyle.TopOffset = state.HeaderRowCount * state.RowHeight + state.ScrollStyle.BorderWidth
        ScrollBox.Refresh()
    End Sub

    ''' <summary>
    ''' Draws a one-row header: light lines along the top and at each column's left edge, dark lines
    ''' at each column's bottom and right edge, and each caption centred in its cell.
    ''' </summary>
    Private Sub DrawHead(ByRef g As Graphics)                           'ヘッダー描画
        If state.HeaderRowCount = 0 Then
            Return
        End If

        Dim p1 As Pen
        Dim frontBrush As SolidBrush
        Dim fnt0 As Font
        Dim p As New Pen(state.LineStyle.LightColor, state.LineStyle.LineWidth)
        p1 = New Pen(state.LineStyle.DarkColor, state.LineStyle.LineWidth)
        fnt0 = New Font(Me.Font.Name, state.HeaderFontSize)
        frontBrush = New SolidBrush(state.HeaderTextColor)

        Dim captionRect As RectangleF
        Dim SFormat0 As New StringFormat
        SFormat0.Alignment = StringAlignment.Center
        SFormat0.LineAlignment = StringAlignment.Center

        g.DrawLine(p, 0, 0, state.ContentWidth - 1, 0)

        Dim j, hc As Integer
        Dim HeaderHit As Helpers.HeaderEntry
        For j = 0 To state.LastVisibleColumn
            g.DrawLine(p, state.ColumnEdges(j), 0, state.ColumnEdges(j), state.RowHeight)
        Next

        For hc = 0 To state.LastVisibleColumn
            HeaderHit = CType(Me.Header.Item("header" & hc + 1), Helpers.HeaderEntry)
            g.DrawLine(p1, state.ColumnEdges(hc) + 1, state.RowHeight - 1, state.ColumnEdges(hc) + HeaderHit.ColumnWidth - 1, state.RowHeight - 1)
            g.DrawLine(p1, state.ColumnEdges(hc) + HeaderHit.ColumnWidth - 1, 0, state.ColumnEdges(hc) + HeaderHit.ColumnWidth - 1, state.RowHeight - 1)
            '文字列の表示(ヘッダー)
            captionRect.Location = New System.Drawing.Point(state.ColumnEdges(hc) + 1, 1)
            captionRect.Size = New System.Drawing.Size(HeaderHit.ColumnWidth - 1, state.RowHeight - 1)
            g.DrawString(HeaderHit.Caption, fnt0, frontBrush, captionRect, SFormat0)
        Next
        fnt0.Dispose()
        frontBrush.Dispose()
        SFormat0.Dispose()
        p.Dispose()
        p1.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the data-row grid: a light line at the top of each data row and at each column's left
    ''' edge over the full height, then a dark line at the bottom and right of each cell.
    ''' </summary>
    Private Sub DrawBoundaryLine(ByRef g As Graphics) '罫線描画
        If state.LineStyle.LineWidth = 0 Then
            Return
        End If

        Dim p1 As Pen
        Dim p As Pen = New Pen(state.LineStyle.LightColor, state.LineStyle.LineWidth)
        p1 = New Pen(state.LineStyle.DarkColor, state.LineStyle.LineWidth)

        Dim i, hc, j As Integer
        Dim Hdr As Helpers.HeaderEntry

        For i = state.HeaderRowCount To state.DisplayRows
            g.DrawLine(p, 0, state.RowHeight * i, state.ContentWidth, state.RowHeight * i)
        Next

        For hc = 0 To state.LastVisibleColumn
            g.DrawLine(p, state.ColumnEdges(hc), 0, state.ColumnEdges(hc), state.RowHeight * state.DisplayRows)
        Next

        For i = state.HeaderRowCount To state.DisplayRows
            For j = 0 To state.LastVisibleColumn
                Hdr = CType(Me.Header.Item("header" & j + 1), Helpers.HeaderEntry)
                g.DrawLine(p1, state.ColumnEdges(j) + 1, (i + 1) * state.RowHeight - 1, state.ColumnEdges(j) + Hdr.ColumnWidth - 1, (i + 1) * state.RowHeight - 1)
                g.DrawLine(p1, state.ColumnEdges(j) + Hdr.ColumnWidth - 1, i * state.RowHeight, state.ColumnEdges(j) + Hdr.ColumnWidth - 1, (i + 1) * state.RowHeight - 1)
            Next
        Next
        p.Dispose()
        p1.Dispose()
    End Sub

    '<<<プロパティ>>>
    Public ReadOnly Property SelectedRow() As Integer
        Get
            ' Data index of the row holding the single check, or -1. In CheckMode clicks leave it
            ' unchanged.
            Return state.SelectedRow
        End Get
    End Property

    Public ReadOnly Property LastRowIndex() As Integer
        Get
            ' Count - 1, so -1 for an empty list.
            Return state.MaxRowIndex
        End Get
    End Property

    '指定セルの状態を取得、変更
    Default Public Property CellData(ByVal Row As Integer, ByVal Col As Integer) As String
        Set(ByVal Value As String)                                                  '[Set]指定セルの状態を変更
            ' Any failure, such as an index outside the list, is ignored and nothing is repainted.
            Try
                Dim Rw As Helpers.SortRecord = CType(dt.Item(Row), Helpers.SortRecord)
                Rw.SetCell(Col, Value)
                ' Repaints only a row inside the window. With ScrollOffset 10 and one header row,
                ' row 15 redraws display row 6 through ReDrawList(6, 6, 15).
                If Row >= state.ScrollOffset AndAlso Row <= state.ScrollOffset + (state.DisplayRows - state.HeaderRowCount) Then
                    Call ReDrawList(Row - state.ScrollOffset + state.HeaderRowCount, Row - state.ScrollOffset + state.HeaderRowCount, Row)
                End If
            Catch ex As Exception
            End Try
        End Set
        Get
            ' Returns "" when the row or column cannot be read.
            Try
                Dim Rw As Helpers.SortRecord = CType(dt.Item(Row), Helpers.SortRecord)
                CellData = Rw.GetCell(Col)
            Catch ex As Exception
                CellData = ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Finds the first header whose Caption equals str and uses its GroupIndex - 1 as the cell
    ''' index. When no caption matches, the index stays 0 and the row's first cell is returned; an
    ''' unreadable row gives "".
    ''' </summary>
    Public Function GetCellText(ByVal Row As Integer, ByVal str As String) As String
        Dim i As Integer
        For Each Hdr As Helpers.HeaderEntry In Header
            If Hdr.Caption = str Then
                i = Hdr.GroupIndex - 1
                Exit For
            End If
        Next
        Try
            Dim Rw As Helpers.SortRecord = CType(dt.Item(Row), Helpers.SortRecord)
            GetCellText = Rw.GetCell(i)
        Catch ex As Exception
            GetCellText = ""
        End Try
    End Function

    Public Function IsRowChecked(ByVal Row As Integer) As Boolean
        ' Anything other than "0" counts as checked; an unreadable row gives False.
        Try
            Dim Rw As Helpers.SortRecord = CType(dt.Item(Row), Helpers.SortRecord)
            If Rw.GetCell(state.CheckColumn) = "0" Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub SetRowChecked(ByVal Row As Integer, ByVal value As Boolean)
        ' Unlike the readers, nothing here is caught, so an out-of-range Row raises from dt.Item.
        Dim Rw As Helpers.SortRecord = CType(dt.Item(Row), Helpers.SortRecord)
        Dim Hdr As Helpers.HeaderEntry
        ' Draws straight onto the display bitmap and refreshes at the end.
        Dim g As Graphics = Graphics.FromImage(DisplayBox.Image)
        Hdr = CType(Header.Item("header" & state.CheckColumn + 1), Helpers.HeaderEntry)
        Dim Place As Rectangle
        ' In single-check mode the old selection is unmarked first, and value only chooses the
        ' image drawn. The row is marked "1" and becomes SelectedRow unless it was the selected
        ' row. No event is raised.
        If Not state.CheckMode Then
            If state.SelectedRow <> -1 Then
                Dim Rw0 As Helpers.SortRecord = CType(dt.Item(state.SelectedRow), Helpers.SortRecord)
                Rw0.SetCell(state.CheckColumn, "0")
            End If
            ' The old selection's image goes back to unchecked when that row is in the window;
            ' with SelectedRow -1 and ScrollOffset 0 the test fails and nothing is drawn.
            If state.SelectedRow >= state.ScrollOffset AndAlso state.SelectedRow <= state.ScrollOffset + (state.DisplayRows - state.HeaderRowCount) Then
                Place = GridCellArea(state.SelectedRow - state.ScrollOffset, state.CheckColumn)
                DrawUncheckedImage(g, Hdr.GetImage(), Place)
            End If
            If state.SelectedRow = Row Then
                state.SelectedRow = -1
            Else
                Rw.SetCell(state.CheckColumn, "1")
                state.SelectedRow = Row
            End If
        ElseIf value Then
            Rw.SetCell(state.CheckColumn, "1")
        Else
            Rw.SetCell(state.CheckColumn, "0")
        End If

        ' The image follows value, whatever mark the data received above.
        If Row >= state.ScrollOffset AndAlso Row <= state.ScrollOffset + (state.DisplayRows - state.HeaderRowCount) Then
            Place = GridCellArea(Row - state.ScrollOffset, state.CheckColumn)
            If value Then
                DrawCheckedImage(g, Hdr.GetImage(), Place)
            Else
                DrawUncheckedImage(g, Hdr.GetImage(), Place)
            End If
        End If
        g.Dispose()
        DisplayBox.Refresh()
    End Sub

    ''' <summary>
    ''' Same test as IsRowChecked, used by the click handler in CheckMode.
    ''' </summary>
    Private Function IsCheckedAt(ByRef Row As Integer) As Boolean
        Try
            Dim RW3 As Helpers.SortRecord = CType(dt.Item(Row), Helpers.SortRecord)
            If RW3.GetCell(state.CheckColumn) = "0" Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes only the stored mark; the caller redraws the image.
    ''' </summary>
    Private Sub UpdateCheckState(ByVal Row As Integer, ByVal value As Boolean)
        Dim Rw As Helpers.SortRecord = CType(dt.Item(Row), Helpers.SortRecord)
        If value Then Rw.SetCell(state.CheckColumn, "1") Else Rw.SetCell(state.CheckColumn, "0")
    End Sub

    ''' <summary>
    ''' Row is a display row with the header as 0. The row framed before is repainted from its data
    ''' to erase its frame, and then the new frame is drawn.
    ''' </summary>
    Private Sub DrawHoverFrame(ByVal Row As Integer)                       '選択行を枠で囲んで描画
        If state.HighlightedRow <> -1 AndAlso state.HighlightedRow <= state.ScrollOffset + (state.DisplayRows - state.HeaderRowCount) Then
            Call ReDrawList(state.HighlightedRow - state.ScrollOffset + state.HeaderRowCount, state.HighlightedRow - state.ScrollOffset + state.HeaderRowCount, state.HighlightedRow)
        End If

        Dim g As Graphics = Graphics.FromImage(DisplayBox.Image)
        Dim p4 As Pen = New Pen(System.Drawing.Brushes.Aqua, 2)
        ' An aqua 2-pixel frame across the full content width; with RowHeight 20, Row 3 and line
        ' width 1 it sits at (1, 61), ContentWidth - 2 by 18.
        g.DrawRectangle(p4, state.LineStyle.LineWidth, Row * state.RowHeight + state.LineStyle.LineWidth, state.ContentWidth - 2, state.RowHeight - 2)
        p4.Dispose()
        g.Dispose()

        ' Stores the data index now framed, taken from HoverRow rather than Row: HoverRow 3 with
        ' offset 10 and one header row gives 12.
        state.HighlightedRow = state.HoverRow + state.ScrollOffset - state.HeaderRowCount
        DisplayBox.Refresh()
    End Sub

    ''' <summary>
    ''' Acts on where MouseMove last put the pointer (HoverRow, HoveredRow, HoveredColumn, MouseX),
    ''' not on the click position.
    ''' </summary>
    Private Sub DisplayBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayBox.Click
        Dim rowIdx As Integer = 0
        Dim comparer As Helpers.RecordComparer
        Dim Rw As Helpers.SortRecord
        Dim checkHeader As Helpers.HeaderEntry
        Dim checkGraphics As Graphics
        Dim Place1 As Rectangle

        ' Display row 0 in a grid with one header row is a header click.
        If state.HoverRow = 0 AndAlso state.HeaderRowCount = 1 AndAlso state.MouseX < state.ContentWidth Then
            'ヘッダーをクリックした時は並べ替え
            If Not state.SortEnabled Then
                Return
            End If
            ' The list is sorted in place, so the rows on screen and every later index follow the
            ' new order.
            sorting.SetSortColumn(state.HoveredColumn)
            comparer = New Helpers.RecordComparer(sorting)
            dt.Sort(comparer)
            ' Redraws the current window without moving the scroll offset.
            Call ReDrawList(state.HeaderRowCount, state.DisplayRows - state.HeaderRowCount, state.ScrollOffset)
            RaiseEvent SoundRequested("sort")
            ' In single-check mode the checked row has moved, so its new index is found by
            ' scanning for the first "1", reported through RowChecked and stored in SelectedRow.
            If state.HasCheckColumn AndAlso Not state.CheckMode AndAlso state.SelectedRow <> -1 Then
                rowIdx = 0
                For Each Rw In dt
                    If Rw.GetCell(state.CheckColumn) = "1" Then
                        RaiseEvent RowChecked(rowIdx)
                        state.SelectedRow = rowIdx
                        Exit For
                    End If
                    rowIdx += 1
                Next
            End If
        Else
            ' A data-row click on a grid with a check column changes the check before RowSelected
            ' is raised.
            If state.HasCheckColumn AndAlso state.MouseX < state.ContentWidth Then
                checkGraphics = Graphics.FromImage(DisplayBox.Image)
                checkHeader = CType(Header.Item("header" & state.CheckColumn + 1), Helpers.HeaderEntry)
                If Not state.CheckMode Then
                    ' The previous selection is unmarked first; clicking it again leaves no
                    ' selection, otherwise the clicked row is marked, drawn checked and selected.
                    If state.SelectedRow <> -1 Then
                        UpdateCheckState(state.SelectedRow, False)
                    End If
                    If state.SelectedRow >= state.ScrollOffset AndAlso state.SelectedRow <= state.ScrollOffset + (state.DisplayRows - state.HeaderRowCount) Then
                        Place1 = GridCellArea(state.SelectedRow - state.ScrollOffset, state.CheckColumn)
                        Call DrawUncheckedImage(checkGraphics, checkHeader.GetImage(), Place1)
                    End If
                    If state.SelectedRow = state.HoveredRow Then
                        state.SelectedRow = -1
                    Else
                        UpdateCheckState(state.HoveredRow, True)
                        ' HoverRow is the display row, so GridCellArea gets it minus the header
                        ' rows, while the data is addressed by HoveredRow.
                        Place1 = GridCellArea(state.HoverRow - state.HeaderRowCount, state.CheckColumn)
                        Call DrawCheckedImage(checkGraphics, checkHeader.GetImage(), Place1)
                        state.SelectedRow = state.HoveredRow
                    End If
                Else
                    ' In CheckMode the hovered row's mark flips and its image follows.
                    Place1 = GridCellArea(state.HoverRow - state.HeaderRowCount, state.CheckColumn)
                    If Not IsCheckedAt(state.HoveredRow) Then
                        UpdateCheckState(state.HoveredRow, True)
                        Call DrawCheckedImage(checkGraphics, checkHeader.GetImage(), Place1)
                    Else
                        UpdateCheckState(state.HoveredRow, False)
                        Call DrawUncheckedImage(checkGraphics, checkHeader.GetImage(), Place1)
                    End If
                End If

                checkGraphics.Dispose()
                DisplayBox.Refresh()
                RaiseEvent RowSelected(state.HoveredRow, state.HoveredColumn)
            ElseIf state.MouseX < state.ContentWidth Then
                RaiseEvent RowSelected(state.HoveredRow, state.HoveredColumn)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Repaints the framed row to erase the hover frame and clears hover state; MouseLeft fires
    ''' only when a data row was hovered.
    ''' </summary>
    Private Sub DisplayBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayBox.MouseLeave
        If state.HighlightedRow >= 0 Then
            Call ReDrawList(state.HighlightedRow - state.ScrollOffset + state.HeaderRowCount, state.HighlightedRow - state.ScrollOffset + state.HeaderRowCount, state.HighlightedRow)
        End If
        If state.HoverRow > 0 Then
            RaiseEvent MouseLeft()
        End If
        state.HoverRow = -1
        state.HighlightedRow = -1
        state.MouseOverDisplay = False
    End Sub

    ''' <summary>
    ''' Tracks the pointer: records whether it is over the data area, finds the hovered column and
    ''' row, draws the hover frame and raises RowHovered when the row changes.
    ''' </summary>
    Private Sub DisplayBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DisplayBox.MouseMove
        Dim Row As Integer
        Dim col As Integer
        ' Inside the data area wheel scrolling is enabled; outside it the frame is erased and the
        ' hover state cleared, as MouseLeave does.
        If e.X >= 0 AndAlso e.X < state.ContentWidth AndAlso e.Y >= state.HeaderRowCount * state.RowHeight AndAlso e.Y < Me.Height Then
            state.MouseOverDisplay = True
        Else
            If state.HighlightedRow <> -1 AndAlso state.HighlightedRow <= state.ScrollOffset + (state.DisplayRows - state.HeaderRowCount) Then
                Call ReDrawList(state.HighlightedRow - state.ScrollOffset + state.HeaderRowCount, state.HighlightedRow - state.ScrollOffset + state.HeaderRowCount, state.HighlightedRow)
            End If
            If state.HoverRow > 0 Then
                RaiseEvent MouseLeft()
            End If
            state.HoverRow = -1
            state.HighlightedRow = -1
            state.MouseOverDisplay = False
        End If

        ' Focus is taken because Windows Forms sends mouse wheel messages to the focused control.
        If Me.Visible Then
            DisplayBox.Focus()
        End If

        state.MouseX = e.X
        ' The hovered column is the first whose right edge lies beyond X, otherwise the last
        ' column. With edges 0, 80, 140, 200, X 100 gives column 1 and X 150 column 2.
        If state.LastVisibleColumn > 0 Then
            For col = 1 To state.LastVisibleColumn
                If e.X < state.ColumnEdges(col) Then
                    state.HoveredColumn = col - 1
                    Exit For
                End If
                If col = state.LastVisibleColumn Then
                    state.HoveredColumn = col
                End If
            Next
        Else
            state.HoveredColumn = 0
        End If

        ' With RowHeight 20, Y 65 gives display row 3.
        Row = Fix(e.Y \ state.RowHeight)
        ' Over the header row HoverRow and HoveredRow are both 0, which the click handler reads as
        ' a header click.
        If Row = 0 AndAlso state.HeaderRowCount = 1 Then
            state.HoverRow = Row
            state.HoveredRow = state.HoverRow
        ElseIf e.X < 0 OrElse e.X > Me.Width Then
            state.HoverRow = -1
            state.HoveredRow = -1
        ElseIf e.X > state.ContentWidth AndAlso e.Y > state.ContentWidth + state.ScrollStyle.Width Then
            state.HoverRow = -1
            state.HoveredRow = -1
        ElseIf e.Y < 0 OrElse e.Y >= Me.Height Then
            state.HoverRow = -1
            state.HoveredRow = -1
        Else
            ' Only a change of display row redraws the frame and raises RowHovered, so moving
            ' within a row does nothing.
            If Row = state.HoverRow Then
                Return
            End If
            ' HoveredRow becomes a data index: display row 3 with ScrollOffset 10 and one header
            ' row is data row 12.
            If state.HeaderRowCount = 1 AndAlso Row <> -1 AndAlso e.X < state.ContentWidth Then
                state.HoverRow = Row
                DrawHoverFrame(state.HoverRow)
                state.HoveredRow = state.HoverRow + state.ScrollOffset - state.HeaderRowCount
                RaiseEvent RowHovered(state.HoveredRow, state.HoveredColumn)
            ElseIf state.HeaderRowCount = 0 AndAlso Row <> -1 AndAlso e.X < state.ContentWidth Then
                state.HoverRow = Row
                DrawHoverFrame(state.HoverRow)
                state.HoveredRow = state.HoverRow + state.ScrollOffset
                RaiseEvent RowHovered(state.HoveredRow, state.HoveredColumn)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scrolls by Step rows per event while the pointer is over the data area, no drag is running
    ''' and the bar is shown. The last offset is rows minus visible rows, so 50 rows with 20 visible
    ''' stop at 30.
    ''' </summary>
    Private Sub DisplayBox_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DisplayBox.MouseWheel
        If state.MouseOverDisplay Then
            If state.ScrollState.Dragging Then
                Return
            End If
            If Not ScrollBox.Visible Then
                Return
            End If
            Dim p As Point
            ' A negative Delta, the wheel turned toward the user, scrolls down.
            If e.Delta < 0 Then
                If state.ScrollOffset = state.MaxRowIndex + 1 - (state.DisplayRows - state.HeaderRowCount) Then
                    Return
                End If
                ' When one more step would reach or pass the end, the offset snaps to the last one
                ' and the thumb to the bottom of the track; with Step 1, offset 29 of 50 rows
                ' snaps to 30.
                If state.MaxRowIndex + 1 <= state.DisplayRows - state.HeaderRowCount + state.ScrollOffset + state.ScrollStyle.Step Then
                    state.ScrollOffset = state.MaxRowIndex + 1 - (state.DisplayRows - state.HeaderRowCount)
                    p = New Point(ScrollBox.Left, state.ScrollStyle.TrackLength - ScrollBox.Height + state.ScrollStyle.TopOffset)
                    ScrollBox.Location = p
                Else
                    state.ScrollOffset += state.ScrollStyle.Step
                    ' The thumb top follows TopOffset + ScrollRatio × (offset + HeaderRowCount);
                    ' with ratio 7.7, offset 5 and one header row it is 21 + 46 = 67.
                    p = New Point(ScrollBox.Left, CInt(state.ScrollStyle.TopOffset + Fix(state.ScrollRatio * (state.ScrollOffset + state.HeaderRowCount))))
                    ScrollBox.Location = p
                End If
            Else
                If state.ScrollOffset = 0 Then
                    Return
                End If
                ' Near the top the offset and thumb snap to 0 and TopOffset.
                If state.ScrollOffset - state.ScrollStyle.Step <= 0 Then
                    state.ScrollOffset = 0
                    p = New Point(ScrollBox.Left, state.ScrollStyle.TopOffset)
                    ScrollBox.Location = p
                Else
                    state.ScrollOffset -= state.ScrollStyle.Step
                    p = New Point(ScrollBox.Left, CInt(state.ScrollStyle.TopOffset + Fix(state.ScrollRatio * (state.ScrollOffset + state.HeaderRowCount))))
                    ScrollBox.Location = p
                End If
            End If
            ' Redraws the whole window at the new offset.
            Call ReDrawList(state.HeaderRowCount, state.DisplayRows - state.HeaderRowCount, state.ScrollOffset)
            RaiseEvent SoundRequested("scroll")
            ' The pointer stayed put but the rows under it moved, so HighlightedRow is set to the
            ' row now under the pointer; DrawHoverFrame then repaints that row instead of a data
            ' index that has scrolled elsewhere, and RowHovered reports it.
            state.HighlightedRow = state.HoverRow + state.ScrollOffset - state.HeaderRowCount
            DrawHoverFrame(state.HoverRow)
            RaiseEvent RowHovered(state.ScrollOffset + state.HoverRow - state.HeaderRowCount, state.HoveredColumn)
            state.HoveredRow = state.ScrollOffset + state.HoverRow - state.HeaderRowCount
        End If
    End Sub

    ''' <summary>
    ''' DragStartY is the grab point inside the thumb, kept so the thumb does not jump to the
    ''' cursor.
    ''' </summary>
    Private Sub ScrollBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ScrollBox.MouseDown
        state.ScrollState.Dragging = True
        state.ScrollState.DragStartY = e.Y
    End Sub

    ''' <summary>
    ''' While dragging, the new thumb top is the cursor's Y in DisplayBox minus the grab point,
    ''' accepted only from just below TopOffset down to the bottom of the track.
    ''' </summary>
    Private Sub ScrollBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ScrollBox.MouseMove
        If Not state.ScrollState.Dragging Then
            Return
        End If
        Dim MBmp As Point
        MBmp = DisplayBox.PointToClient(System.Windows.Forms.Cursor.Position)

        If MBmp.Y - state.ScrollState.DragStartY > state.ScrollStyle.TopOffset _
                AndAlso MBmp.Y - state.ScrollState.DragStartY <= Me.Height - ScrollBox.Height - state.ScrollStyle.BorderWidth Then
            Dim p As New Point(ScrollBox.Left, MBmp.Y - state.ScrollState.DragStartY)
            ScrollBox.Location = p
            ' The offset is thumb travel divided by ScrollRatio, truncated: top 67, TopOffset 21
            ' and ratio 7.7 give 5. It is then capped at the last offset.
            state.ScrollOffset = CInt(Fix((ScrollBox.Top - state.ScrollStyle.TopOffset) / state.ScrollRatio))

            If state.MaxRowIndex + 1 < state.ScrollOffset + (state.DisplayRows - state.HeaderRowCount) Then
                state.ScrollOffset = state.MaxRowIndex + 1 - (state.DisplayRows - state.HeaderRowCount)
            End If

            ' Rows and the scroll sound change only when the offset moves by at least one row; the
            ' hover frame is not redrawn here.
            If state.ScrollOffset <> state.PreviousScrollOffset Then
                Call ReDrawList(state.HeaderRowCount, state.DisplayRows - state.HeaderRowCount, state.ScrollOffset)
                state.PreviousScrollOffset = state.ScrollOffset
                RaiseEvent SoundRequested("scroll")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ends the drag. An offset of 0 puts the thumb back at TopOffset, which the drag test itself
    ''' excludes, and the last offset puts it at the bottom of the track.
    ''' </summary>
    Private Sub ScrollBox_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ScrollBox.MouseUp
        state.ScrollState.Dragging = False

        '端に達していたら位置を合わせる
        Dim p As Point
        If state.ScrollOffset = 0 Then
            p = New Point(ScrollBox.Left, state.ScrollStyle.TopOffset)
            ScrollBox.Location = p
        ElseIf state.ScrollOffset = state.MaxRowIndex + 1 - (state.DisplayRows - state.HeaderRowCount) Then
            p = New Point(ScrollBox.Left, state.ScrollStyle.TrackLength - ScrollBox.Height + state.ScrollStyle.TopOffset)
            ScrollBox.Location = p
        End If
    End Sub

    ''' <summary>
    ''' Row arguments are data indexes in the current sort order; column arguments are visible
    ''' column indexes from the hit test.
    ''' </summary>
    Public Delegate Sub RowSelectedHandler(ByVal SelectRow As Integer, ByVal DataCols As Integer)
    Public Delegate Sub RowHoverHandler(ByVal MouseRow As Integer, ByVal DataCols As Integer)
    Public Delegate Sub MouseLeaveHandler()
    Public Delegate Sub SoundHandler(ByVal SoundName As String)
    Public Delegate Sub RowCheckedHandler(ByVal CheckedRow As Integer)

    ''' <summary>
    ''' Buffer holds the shade-tinted background with grid lines, header and scroll frame; drawing
    ''' code copies patches from it to erase.
    ''' </summary>
    Private Structure ShadeStyle
        Public Buffer As Bitmap
        Public ShadeColor As Color
        Public ShadeAlpha As Integer
    End Structure

    ''' <summary>
    ''' HighlightBuffer is the same background in the highlight tint, copied from for Bar gauges.
    ''' </summary>
    Private Structure HighlightStyle
        Public HighlightColor As Color
        Public HighlightAlpha As Integer
        Public HighlightBuffer As Bitmap
    End Structure

    ''' <summary>
    ''' Dragging blocks wheel scrolling; DragStartY is the grab offset inside the thumb.
    ''' </summary>
    Private Structure ScrollBarState
        Public DragStartX As Integer
        Public DragCurrentY As Integer
        Public DragStartY As Integer
        Public BackImage As Bitmap
        Public BackColor As Color
        Public Dragging As Boolean
    End Structure

    ''' <summary>
    ''' HoverRow is a display row, with the header as 0 and -1 for none. HoveredRow, HighlightedRow,
    ''' SelectedRow and ScrollOffset are data indexes, where -1 means none for the first three.
    ''' Columns run from 0 to LastVisibleColumn.
    ''' </summary>
    Private Structure GridState
        Public MaxRowIndex As Integer
        Public MaxColumnIndex As Integer
        Public RowAnchor As Integer
        Public ColumnAnchor As Integer
        Public HoveredRow As Integer
        Public HoveredColumn As Integer
        ''' <summary>
        ''' Display rows including header rows; it sets the control height.
        ''' </summary>
        Public DisplayRows As Integer
        Public LastVisibleColumn As Integer
        Public ScrollOffset As Integer
        Public PreviousScrollOffset As Integer
        Public HeaderRowCount As Integer
        Public MaxDisplayRows As Integer
        Public RowHeight As Integer
        Public CheckMode As Boolean
        Public SelectedRow As Integer
        Public CheckColumn As Integer
        Public CellFontSize As Integer
        Public HeaderFontSize As Integer
        Public SelectionColor As Color
        Public HeaderTextColor As Color
        ''' <summary>
        ''' Thumb pixels per scrolled row, set by DrawScrollBar.
        ''' </summary>
        Public ScrollRatio As Double
        Public LastDrawnRow As Integer
        Public HoverRow As Integer
        ''' <summary>
        ''' Sum of column widths up to the separator, which is also the x where the scroll bar
        ''' starts.
        ''' </summary>
        Public ContentWidth As Integer
        Public LastClickX As Integer
        Public HighlightedRow As Integer
        ''' <summary>
        ''' Last pointer X from MouseMove; the click handler uses it to ignore clicks over the
        ''' scroll bar area.
        ''' </summary>
        Public MouseX As Integer
        Public SortEnabled As Boolean
        Public HasCheckColumn As Boolean
        ''' <summary>
        ''' True while the pointer is over the data area; wheel scrolling requires it.
        ''' </summary>
        Public MouseOverDisplay As Boolean
        Public ColumnEdges() As Integer
        Public BackgroundImage As Bitmap
        Public ScrollStyle As ScrollBarStyle
        Public ScrollState As ScrollBarState
        Public LineStyle As GridLineStyle
        Public ShadeStyle As ShadeStyle
        Public HighlightStyle As HighlightStyle
    End Structure

    ''' <summary>
    ''' TrackLength and TopOffset are derived by DrawScrollBar; the rest are styles set through
    ''' properties.
    ''' </summary>
    Private Structure ScrollBarStyle
        Public TrackLength As Integer
        Public Width As Integer
        Public BorderWidth As Integer
        Public [Step] As Integer
        Public TopOffset As Integer
        Public Color As Color
    End Structure

    ''' <summary>
    ''' LightColor and DarkColor draw the two sides of each cell's lines, and LineWidth applies to
    ''' both pens.
    ''' </summary>
    Private Structure GridLineStyle
        Public BorderColor As Color
        Public LineWidth As Integer
        Public LightColor As Color
        Public DarkColor As Color
    End Structure

End Class
