''' <summary>
''' Shows a dialog drawn over a 480 by 320 background image, with OK and cancel labels, and collects
''' one string answer that callers read through GetResult. The constructor builds the picture box,
''' both labels and a clean copy of the background. The caller then uses one of ShowTextInput,
''' ShowLines, ShowQuantity or ShowChoices, which paints the message into the picture box image and
''' adds the matching input control. That control's handlers keep result up to date and turn OK on
''' only while the input is acceptable. The OK and cancel handlers set DialogResult and close the
''' form.
''' </summary>
Public Class MessageForm
    ''' <summary>
    ''' Answer returned by GetResult: the typed text, the slider value as text, or the chosen cell
    ''' values. It stays Nothing until one of the input handlers sets it.
    ''' </summary>
    Private result As String
    Private picMain As PictureBox
    Private Const FormWidth As Integer = 480
    Private Const FormHeight As Integer = 320
    ''' <summary>
    ''' Copy of the background taken before any text is drawn, so DrawQuantityText can erase its
    ''' line by copying this clean area back.
    ''' </summary>
    Private blankCanvas As Bitmap
    ''' <summary>
    ''' Template for the quantity line; the words count and price in it are replaced by the slider
    ''' value and by that value times unitPrice.
    ''' </summary>
    Private quantityFormat As String = ""
    Private unitPrice As Integer = 0
    ''' <summary>
    ''' Column whose cell text becomes the result when grid rows are checked.
    ''' </summary>
    Private valueColumn As String = "0"
    ''' <summary>
    ''' Character limit checked in cText_TextChanged; the TextBox is given no MaxLength here, so
    ''' longer text can be typed but leaves OK inactive.
    ''' </summary>
    Private maxTextLength As Integer = 10

    Public Function GetResult() As String
        Return Me.result
    End Function

    Public Sub New(ByVal location As Point, ByRef sourceImage As Bitmap, Optional ByVal okText As String = "はい", _
                   Optional ByVal cancelText As String = "いいえ")
        '読み込み
        Me.InitializeComponent()
        '裏の生成pic作成
        Me.Location = location
        Me.Size = New Size(FormWidth, FormHeight)
        ' The DrawImage overload used below copies the top-left 480 by 320 pixel region of
        ' sourceImage onto the canvas at 0,0 without scaling it.
        Me.picMain = New PictureBox
        '描画先とするImageオブジェクトを作成する
        Dim canvas As Bitmap = New Bitmap(FormWidth, FormHeight)
        'ImageオブジェクトのGraphicsオブジェクトを作成する
        Dim g As Graphics = Graphics.FromImage(canvas)
        '画像を拡大縮小して描画する
        g.DrawImage(sourceImage, 0, 0, New Rectangle(0, 0, FormWidth, FormHeight), GraphicsUnit.Pixel)
        'リソースを解放する
        g.Dispose()

        '表示
        With Me.picMain
            'Picture1 の位置
            .Location = New System.Drawing.Point(0, 0)
            'Picture1 の大きさ
            .Size = New Size(FormWidth, FormHeight)
            '表示する画像を指定する
            .Image = canvas
            '表示する
            .Visible = True
        End With

        Controls.Add(Me.picMain)
        ' Taken right after the picture box gets its image and before any Show method draws text
        ' onto that same bitmap.
        Me.blankCanvas = New Bitmap(FormWidth, FormHeight)
        Dim backGraphics As Graphics = Graphics.FromImage(Me.blankCanvas)
        backGraphics.DrawImage(Me.picMain.Image, 0, 0, New Rectangle(0, 0, FormWidth, FormHeight), GraphicsUnit.Pixel)
        backGraphics.Dispose()
        '＊本体の追加

        Me.cmdOK = New GraphicalLabel(New System.Drawing.Point(Me.picMain.Width - 180, Me.picMain.Height - 35), New Size(75, 25))
        ' Labels sit 35 pixels above the bottom edge: with the 480 by 320 picture, OK starts at x
        ' 300 and cancel at x 395, both at y 285 and 75 wide, leaving a 20 pixel gap.
        With Me.cmdOK
            .FontSize = 14
            .SetImage(Me.picMain.Image)
            .Caption = okText
            .ToggleEnabled = False
        End With
        ' Labels are children of the picture box, so their locations are relative to the image
        ' rather than the form.
        Me.picMain.Controls.Add(Me.cmdOK)

        Me.cmdCancel = New GraphicalLabel(New System.Drawing.Point(Me.picMain.Width - 85, Me.picMain.Height - 35), New Size(75, 25))
        With Me.cmdCancel
            .FontSize = 14
            .SetImage(Me.picMain.Image)
            .Caption = cancelText
            .ToggleEnabled = False
        End With
        Me.picMain.Controls.Add(Me.cmdCancel)
    End Sub

    '文字の描画
    Public Sub ShowTextInput(ByVal message As String, Optional ByVal showCancel As Boolean = False, Optional ByVal showTextBox As Boolean = False, Optional ByVal maxLength As Integer = 10)
        '描画
        Dim textFont = New Font("MS UI Gothic", 14.0F)
        ' Text is drawn into the picture box's bitmap itself, so Refresh is needed to show it and
        ' the text stays in the image afterwards.
        Dim g As Graphics = Graphics.FromImage(Me.picMain.Image)
        Helpers.DrawMarkupText(g, message, textFont, Drawing.Color.White, 20, 20)
        textFont.Dispose()
        g.Dispose()
        '再描画
        Me.picMain.Refresh()
        ' Cancel is shown only when showCancel is True, which is not the default.
        Me.cmdCancel.Visible = showCancel

        'テキストボックスも描画
        If showTextBox Then
            Me.cText = New TextBox()
            Me.maxTextLength = maxLength
            With Me.cText
                .Font = New Font(Me.Font.Name, 14)
                .Location = New System.Drawing.Point(50, 220)
                .Size = New Size(380, 25)
                .ImeMode = ImeMode.On
                .Visible = True
            End With
            Me.picMain.Controls.Add(Me.cText)
            ' OK starts inactive because the box starts empty; cText_TextChanged turns it on once
            ' the text is non-empty and within maxTextLength.
            Me.cmdOK.IsActive = False
        End If
    End Sub

    '文字の描画
    Public Sub ShowLines(ByVal message As String, ByVal lineY As Integer, ByVal leftText As String, ByVal rightText As String, ByVal footerText As String)
        Dim textFont = New Font("MS UI Gothic", 14.0F)
        Dim g As Graphics = Graphics.FromImage(Me.picMain.Image)
        Helpers.DrawMarkupText(g, message, textFont, Drawing.Color.White, 20, 20)
        Helpers.DrawMarkupText(g, leftText, textFont, Drawing.Color.White, 10, lineY)
        ' Two columns on one row: leftText at x 10 and rightText at half the form width, which is
        ' 240 for the 480 wide form.
        Helpers.DrawMarkupText(g, rightText, textFont, Drawing.Color.White, Me.Size.Width \ 2, lineY)
        ' Footer sits 80 pixels above the bottom, y 240 for the 320 high form.
        Helpers.DrawMarkupText(g, footerText, textFont, Drawing.Color.White, 20, Me.Size.Height - 80)
        textFont.Dispose()
        g.Dispose()
        Me.picMain.Refresh()
        ' This layout offers only OK; cancel is hidden regardless of earlier calls.
        Me.cmdCancel.Visible = False
    End Sub

    Public Sub ShowQuantity(ByVal message As String, ByVal initialValue As Integer, ByVal maxValue As Integer, ByVal minValue As Integer, ByVal formatText As String, ByVal price As Integer)
        Dim textFont = New Font("MS UI Gothic", 14.0F)
        Dim g As Graphics = Graphics.FromImage(Me.picMain.Image)
        Helpers.DrawMarkupText(g, message, textFont, Drawing.Color.White, 20, 20)
        Me.cSlider = New GraphicalSlider(New System.Drawing.Point(50, 220), New Size(380, 20))
        With Me.cSlider
            .ShowThumbs = True
            .MaximumValue = maxValue
            .MinimumValue = minValue
            .Enabled = True
            .Visible = True
            .csPaint(Me.picMain.Image, initialValue)
        End With
        Me.picMain.Controls.Add(Me.cSlider)
        ' Both values must be stored before the DrawQuantityText call below, since it reads them.
        Me.quantityFormat = formatText
        Me.unitPrice = price
        textFont.Dispose()
        g.Dispose()
        Me.DrawQuantityText(initialValue)
        Me.picMain.Refresh()
        ' A start at or below the minimum leaves OK inactive; cSlider_ValueChanging also activates
        ' it only above the minimum, so the minimum itself never counts as a choice.
        If initialValue <= minValue Then
            Me.cmdOK.IsActive = False
        End If
    End Sub

    'リストボックスの描画
    Public Sub ShowChoices(ByVal message As String, ByVal items As ArrayList, ByVal tableName As String, _
                  ByVal columnName As String, Optional ByVal multiSelect As Boolean = False)
        ' Stored before the grid is built because cList_RowSelected reads it to pick the result
        ' cell.
        Me.valueColumn = columnName
        Dim textFont = New Font("MS UI Gothic", 14.0F)
        Dim g As Graphics = Graphics.FromImage(Me.picMain.Image)
        Helpers.DrawMarkupText(g, message, textFont, Drawing.Color.White, 20, 20)
        Me.cList = New GraphicalGrid(New System.Drawing.Point(50, 70), _
                                                  Me.picMain.Image)
        AddHandler Me.cList.RowHovered, AddressOf Me.cList_RowHovered
        With Me.cList
            .SetScrollBarImage(Globals.Images.GetImage("スクロール"))
            .CheckMode = multiSelect
            .MaxDisplayRows = 10
            .LoadData(Globals.Table.FindHeaders(tableName), items)
            .Visible = True
            .Enabled = True
        End With
        Me.picMain.Controls.Add(Me.cList)
        textFont.Dispose()
        g.Dispose()
        Me.picMain.Refresh()
        ' OK stays inactive until a row selection produces a non-empty result.
        Me.cmdOK.IsActive = False
    End Sub

    ''' <summary>
    ''' Example: format "count個 price円" with unitPrice 150 and count 3 becomes "3個 450円", drawn in
    ''' the strip at 50,250.
    ''' </summary>
    Private Sub DrawQuantityText(ByVal count As Integer)
        Dim text As String = Me.quantityFormat
        text = text.Replace("count", CStr(count))
        text = text.Replace("price", CStr(count * Me.unitPrice))
        Dim g As Graphics = Graphics.FromImage(Me.picMain.Image)
        Dim area = New Rectangle(50, 250, 410, 25)
        ' Copies the same 410 by 25 strip from blankCanvas back to 50,250, wiping the previous
        ' quantity text; without it successive values would overlap.
        g.DrawImage(Me.blankCanvas, 50, 250, area, GraphicsUnit.Pixel)
        Dim areaF = CType(area, RectangleF)
        Dim textFont = New Font("MS UI Gothic", 14.0F)
        ' Text is right-aligned (Far) and vertically centred within the strip.
        Helpers.DrawColoredText(g, text, textFont, areaF, Drawing.Color.White, StringAlignment.Far, _
                        StringAlignment.Center, False)
        textFont.Dispose()
        g.Dispose()
        Me.picMain.Refresh()
    End Sub

    ''' <summary>
    ''' Setting DialogResult before closing lets the caller tell which label closed the form.
    ''' </summary>
    Private Sub cmdOK_LeftClicked() Handles cmdOK.LeftClicked
        '' はい
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_LeftClicked() Handles cmdCancel.LeftClicked
        '' いいえ
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Result holds the value as text, such as "5"; OK is active only above MinimumValue, so with a
    ''' minimum of 0 a value of 0 disables it.
    ''' </summary>
    Private Sub cSlider_ValueChanging(ByRef value As Integer, ByRef cancel As Boolean) Handles cSlider.ValueChanging
        Me.result = value.ToString
        Me.DrawQuantityText(value)
        If value > Me.cSlider.MinimumValue Then
            Me.cmdOK.IsActive = True
        Else
            Me.cmdOK.IsActive = False
        End If
    End Sub

    ' Hovering a choice changes nothing; only a selection sets the result.
    Private Sub cList_RowHovered(ByVal rowIndex As Integer, ByVal subIndex As Integer)
    End Sub

    Private Sub cList_RowSelected(ByVal rowIndex As Integer, ByVal subIndex As Integer) Handles cList.RowSelected
        Me.result = ""
        ' Single-select: result is the clicked row's valueColumn text only if that row is now
        ' checked; unchecking it clears result and disables OK.
        If Me.cList.CheckMode = False Then
            If Me.cList.IsRowChecked(rowIndex) Then
                Me.result = Me.cList.GetCellText(rowIndex, Me.valueColumn)
                Me.cmdOK.IsActive = True
            Else
                Me.cmdOK.IsActive = False
            End If
        Else
            Me.result = ""
            'cListの項目のoutputフラグをチェックする
            For i As Integer = 0 To Me.cList.LastRowIndex
                If Me.cList.IsRowChecked(i) Then
                    Me.result &= Me.cList.GetCellText(i, Me.valueColumn) & ":"
                End If
            Next i
            If Me.result <> "" Then
                ' Drops the trailing colon: checked rows "A" and "C" build "A:C:", which becomes
                ' "A:C".
                Me.result = Me.result.Substring(0, Me.result.Length - 1)
                Me.cmdOK.IsActive = True
            Else
                Me.cmdOK.IsActive = False
            End If
        End If
    End Sub

    Private Sub cText_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cText.TextChanged
        ' Count gives the number of Chars in the text; with the default limit of 10, an
        ' 11-character entry or an empty box clears result and disables OK.
        If Me.cText.Text <> "" AndAlso Me.cText.Text.Count <= Me.maxTextLength Then
            Me.cmdOK.IsActive = True
            Me.result = Me.cText.Text
        Else
            Me.cmdOK.IsActive = False
            Me.result = ""
        End If
    End Sub

    Private Sub MessageForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

    End Sub
End Class
