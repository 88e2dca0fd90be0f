''' <summary>
''' A WinForms user control that draws lines of text over a background made from a supplied image,
''' with optional colour markup, and shows the result in Display. RenderImage must run first: it
''' works out how many rows fit in the control, builds the background canvas and clears the view.
''' SetText then either replaces the text and lets the user page through it with a draggable thumb
''' and the mouse wheel (Paged), or appends lines and animates them rising from mid-view
''' (Scrolling). Every frame goes through DrawLines, which repaints the canvas and border with
''' ClearBackBmp and then draws rows from textLines. All mutable state lives in the single Res
''' structure together with the textLines buffer.
''' </summary>
Public Class GraphicalReportControl

    '===============================================
    'テキスト描画クラス ucGraphicalReport
    'Scrollbar と書いてあるのはスクロールバーのつまみ部分。
    '===============================================

    ''' <summary>
    ''' もしピクチャがクリックされたら発生する。
    ''' </summary>
    ''' <remarks></remarks>
    Public Event Clicked As ClickHandler

    ''' <summary>
    ''' Signature of Clicked. It carries no arguments, and Display_Click raises it only in Paged
    ''' mode.
    ''' </summary>
    Public Delegate Sub ClickHandler()

    ''' <summary>
    ''' Thickness insets the thumb's top and bottom positions and is passed with Color to
    ''' Helpers.DrawBorder on every redraw.
    ''' </summary>
    Private Structure Border
        Dim Color As Color
        Dim Thickness As Integer
    End Structure

    ''' <summary>
    ''' Canvas holds the background that RenderImage builds; ClearBackBmp copies it onto
    ''' Display.Image before each frame, so text never accumulates across frames.
    ''' </summary>
    Private Structure TextStyle
        Dim Canvas As Bitmap                            '描画ビットマップ
        Dim BackgroundColor As Color
        Dim BackgroundOpacity As Integer
        Dim FontSize As Integer                         '文字サイズ
        Dim TextColor As Color                          '描画色
    End Structure

    ''' <summary>
    ''' Index is the first buffer line shown in Paged mode, driven by the thumb and the wheel.
    ''' LastIndex lets a drag skip redrawing when the row has not changed. DragStartY is the y
    ''' offset inside the thumb where the press happened.
    ''' </summary>
    Private Structure ScrollState
        Dim Index As Integer                            '読込開始行
        Dim LastIndex As Integer                        '最後に描画した読込開始行
        Dim IsDragging As Boolean
        Dim DragStartY As Single
    End Structure

    ''' <summary>
    ''' Held in one field, Res, so nested members such as Res.Style.FontSize are assigned in place.
    ''' </summary>
    Private Structure ReportState
        Dim Border As Border
        Dim Style As TextStyle
        Dim Scroll As ScrollState
        ''' <summary>
        ''' Count of valid entries in textLines. ResetPage zeroes it without shrinking the array, so
        ''' it can be smaller than the array length.
        ''' </summary>
        Dim LineCount As Integer                        '何行あるかが入る
        ''' <summary>
        ''' Pixels of thumb travel per text line. SetPageText sets it, and both the drag and wheel
        ''' handlers use it.
        ''' </summary>
        Dim ScrollStep As Single                        'Scrollbarの移動量
        Dim IsScrollable As Boolean                     'Scrollbarを表示しているかを示す
        ''' <summary>
        ''' Zero until RenderImage computes it, so text set before that call draws no rows.
        ''' </summary>
        Dim VisibleLines As Integer                     '可読行数
        Dim Padding As Integer
        ''' <summary>
        ''' Set by AppendScrollText and used there to choose between a jump and an animation.
        ''' </summary>
        Dim AddedLines As Integer                       '最後に追加した行数を示す
        Dim ScrollbarWidth As Integer                   'Scrollbarの幅を保持する。
        Dim Image As Image
        ''' <summary>
        ''' The parameterless constructor leaves this at 0, which matches neither enum value;
        ''' SetText then routes text like Scrolling mode, and Display_Click raises no event.
        ''' </summary>
        Dim Mode As ReportMode
        Dim ScrollDelay As Integer                      'スクロールの間隔（ミリ秒）
        Dim WheelEnabled As Boolean
    End Structure

    ''' <summary>
    ''' Paged replaces the whole text on each SetText and is scrolled by the user. Scrolling appends
    ''' text and animates it upward on its own.
    ''' </summary>
    Public Enum ReportMode
        Paged = 1
        Scrolling = 2
    End Enum

    Private Res As ReportState

    ''' <summary>
    ''' One entry per CRLF-separated line of the text given to SetText.
    ''' </summary>
    Private textLines() As String

    '===========================================
    'よそから見える変数
    '===========================================
    Public ReadOnly Property Snapshot As Bitmap             'テキストを表示している画像
        Get
            ' Returns the image Display holds, which is the bitmap every DrawLines and
            ' ClearBackBmp call draws into.
            Return CType(Display.Image, Bitmap)
        End Get
    End Property

    '===========================================
    'Property
    '===========================================
    Public Property ScrollDelayMs As Integer
        Get
            ' Used as the Thread.Sleep length between animation frames. Sleep rejects negative
            ' values other than -1, which waits forever.
            Return Res.ScrollDelay
        End Get
        Set(value As Integer)
            Res.ScrollDelay = value
        End Set
    End Property

    ''' <summary>
    ''' BackgroundOpacity and BackgroundColor are read only by RenderImage, so a change shows after the next
    ''' RenderImage call.
    ''' </summary>
    Public Property BackgroundOpacity As Integer
        Get
            Return Res.Style.BackgroundOpacity
        End Get
        Set(value As Integer)
            Res.Style.BackgroundOpacity = value
        End Set
    End Property

    Public Property BackgroundColor As Color
        Get
            Return Res.Style.BackgroundColor
        End Get
        Set(value As Color)
            Res.Style.BackgroundColor = value
        End Set
    End Property

    Public Property BorderColor As Color
        Get
            ' ClearBackBmp reads this on every redraw, so a change shows on the next frame without
            ' calling RenderImage.
            Return Res.Border.Color
        End Get
        Set(value As Color)
            Res.Border.Color = value
        End Set
    End Property

    Public Property TextColor As Color
        Get
            Return Res.Style.TextColor
        End Get
        Set(value As Color)
            ' DrawLines reads this per segment, so the change applies from the next redraw only;
            ' pixels already drawn keep the old colour.
            Res.Style.TextColor = value
        End Set
    End Property

    Public Property FontSize As Integer
        Get
            Return Res.Style.FontSize
        End Get
        Set(value As Integer)
            ' VisibleLines is derived from the font height only in RenderImage, so call
            ' RenderImage again after changing this, or rows will no longer match the view height.
            Res.Style.FontSize = value
        End Set
    End Property

    '============================================================
    'Constractor
    '============================================================
    Sub New()
        InitializeComponent()
        ' The same images, thumb and defaults as the sized constructor, at the size the designer gives.
        Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        ' Both bitmaps take the control's current size; later resizing of the control does not
        ' resize them.
        Res.Style.Canvas = New Bitmap(Me.Size.Width, Me.Size.Height)
        ' Making the thumb a child of Display puts its coordinates in Display's client space, the
        ' same space the drag handler converts the cursor into.
        Display.Controls.Add(Scrollbar)
        ' Mode is left unset here. VisibleLines also stays 0 until RenderImage.
        Initialize_MemberVariable()
    End Sub

    '============================================================
    '各種初期化
    '============================================================
    Sub New(ByVal Loc As Point, ByVal Sz As Size, ByVal Mode As ReportMode)                    '場所と大きさを手動設定するコンストラクタ
        InitializeComponent()
        Me.Location = Loc                                               '場所設定
        Me.Size = Sz                                                    '大きさ設定

        ' Display.Image and the canvas keep the size given here; every draw needs them.
        Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)       '描画ビットマップを設定
        Res.Style.Canvas = New Bitmap(Me.Size.Width, Me.Size.Height)    '背景ビットマップを設定
        ' Mode is fixed at construction; no property changes it later.
        Res.Mode = Mode                                                 '動作モードを設定
        Display.Controls.Add(Scrollbar)                                 'スクロールバーを追加する
        Initialize_MemberVariable()                                     'フィールドを初期化
    End Sub

    ''' <summary>
    ''' Sets styling defaults only. It leaves Mode, VisibleLines and the text buffer alone.
    ''' </summary>
    Private Sub Initialize_MemberVariable()
        Res.Style.TextColor = Color.White                               'デフォルト描画色は白
        Res.Style.FontSize = 12                                         '文字の大きさはデフォルト12
        Res.Style.BackgroundColor = Color.Black                            '背景の色はデフォルト黒
        Res.Style.BackgroundOpacity = 50                                     '背景の濃さはデフォルトで50
        Res.Border.Color = Color.Gold                                   '枠色はデフォルトでゴールド
        Res.Border.Thickness = 1                                        '枠幅はデフォルトで1
        Res.ScrollbarWidth = 10
        Res.ScrollDelay = 500                                           '更新間隔は0.5秒が基本
        Scrollbar.Visible = False                                       'スクロールバーは描画されない
    End Sub

    ''' <summary>
    ''' 画像を設定し、ビューの大きさに合わせて背景を作る
    ''' (1度目の描画を行う)
    ''' </summary>
    ''' <param name="Bc"></param>
    ''' <remarks></remarks>
    Public Sub RenderImage(ByRef Bc As Image)
        Res.Image = Bc                                                                      'Backimageを設定

        Dim Str_Font As New Font(Me.Font.Name, Res.Style.FontSize)                          '一時的に文字枠を作り、

        ' Each row is the font height plus 2 pixels, and integer division drops any partial row.
        ' For example, a height of 200 with a font height of 18 gives 200 \ 20 = 10 rows.
        Res.VisibleLines = Me.Size.Height \ (Str_Font.Height + 2)                           '現在の文字ハイトに対する表示可能行数の算定
        Str_Font.Dispose()
        ' Builds Canvas from the image, the control's location and size, and the background colour
        ' and opacity. Later frames copy Canvas rather than recomputing it.
        Helpers.ApplyAlphaMatrix(Res.Image, Res.Style.Canvas, Me.Location, Me.Size, Res.Style.BackgroundColor, Res.Style.BackgroundOpacity)      '指定されたサイズに画像を合わせる
        ' Clears any current text and paints the new background, so RenderImage also discards what
        ' was shown.
        Me.ResetPage()
    End Sub

    ''' <summary>
    ''' ビューの左上を基準に文字列を描画する
    ''' </summary>
    ''' <param name="Gr">書き込まれるビットマップのグラフィックス処理系</param>
    ''' <param name="bounds">描画されるべき大きさ</param>
    ''' <param name="str_">描画文字列</param>
    ''' <param name="color_">描画色</param>
    ''' <remarks></remarks>
    Private Sub DrawSegment(ByRef Gr As Graphics, ByRef bounds As RectangleF, ByVal str_ As String, ByVal color_ As Color)
        ' Font, brush and format are created and disposed on each call. The vertical centring
        ' places the text inside whatever height the caller gives in bounds.
        Dim Str_Font As New Font(Me.Font.Name, Res.Style.FontSize)                              '一時的に文字枠を作り、
        Dim my_b As New SolidBrush(color_)
        Dim Fmt As New StringFormat                                                             '文字列の描画方向を指定する
        Fmt.Alignment = StringAlignment.Near                                                    '左上を起点に描画し始める
        Fmt.LineAlignment = StringAlignment.Center

        Gr.DrawString(str_, Str_Font, my_b, bounds, Fmt)                                        '文字列を描画する

        Str_Font.Dispose()                                                                      '中身を開放する
        my_b.Dispose()
        Fmt.Dispose()
    End Sub

    ''' <summary>
    ''' 位置startから注目行の画像を作る。
    ''' </summary>
    ''' <param name="Gr"></param>
    ''' <param name="Start">読位置。0の時は作成時。</param>
    ''' <param name="Space"></param>
    ''' <remarks></remarks>
    Private Sub DrawLines(ByRef Gr As Graphics, ByVal start As Integer, Optional ByVal Space As Integer = 0)
        Dim i As Integer                                            '添え字
        Dim Str_Font As New Font(Me.Font.Name, Res.Style.FontSize)  '一時的に文字枠を作り、
        Dim str_ As String
        Dim referer_end As Integer
        Dim Rc As RectangleF
        Dim begin_point As Integer
        Dim To_Begin_str As String = "<color=#"
        Dim To_End_str As String = "</color>"
        Dim color_reader As Integer
        Dim begin_color As Integer
        begin_point = 0
        begin_color = 0
        Dim Fmt As StringFormat

        Fmt = New StringFormat                                                  '文字列の描画方向を指定する
        Fmt.Alignment = StringAlignment.Near                                    '左上を起点に描画し始める
        Fmt.LineAlignment = StringAlignment.Center

        If Space < 0 Then
            Space = 0
        End If

        ' Clearing first is what makes each call a complete frame rather than drawing over the
        ' previous one.
        Call ClearBackBmp()

        For i = 0 To Res.VisibleLines - Space - 1                    '1行ずつ追加
            ' Rows past the end of the buffer stay blank, which is how short text leaves empty
            ' space at the bottom.
            If ((i + start) < Res.LineCount) Then

                ' A line whose first backslash is followed by a hex colour is read as "text\colour".
                ' The part before the first backslash is drawn whole in that colour, inline
                ' <color=#...> markup on that line is not parsed, and anything after a second
                ' backslash is dropped. Any other line with a backslash is drawn as plain text.
                If textLines(i + start).IndexOf("\") >= 0 AndAlso Integer.TryParse(textLines(i + start).Split("\"c)(1), Globalization.NumberStyles.AllowHexSpecifier, Nothing, 0) Then
                    Dim str_ary() As String
                    str_ary = textLines(i + start).Split("\"c)
                    Dim col As Color

                    col = System.Drawing.ColorTranslator.FromHtml("#" + str_ary(1))           'カラーコードを RGB Colorに直す

                    ' Same row position formula as the markup branch, so coloured and plain lines
                    ' line up.
                    Rc.Location = New PointF(2, 1 + (Str_Font.Height + 2) * i + Space * (Str_Font.Height + 2))
                    Rc.Size = New Size(Me.Size.Width - 2, Str_Font.Height + 2)

                    DrawSegment(Gr, Rc, str_ary(0), col)
                Else
                    Rc.Location = New PointF(2, 1 + (Str_Font.Height + 2) * i + Space * (Str_Font.Height + 2))

                    begin_point = 0                                                         '全文読む
                    begin_color = 0
                    ' Segments are drawn left to right, and Rc's x is advanced after each one. For
                    ' example, "a<color=#FF0000>b</color>c" draws "a" in TextColor, "b" in red,
                    ' then "c" in TextColor.
                    begin_color = textLines(i + start).IndexOf(To_Begin_str)                             '行始まりから色変更命令<color=があるかどうかを判定する。

                    If begin_color >= 0 Then                                                '色付け変更命令がある場合、
                        While begin_color >= 0
                            referer_end = textLines(i + start).IndexOf(">", begin_color)
                            Dim color_code As String = ""
                            If referer_end >= 0 Then
                                ' The colour code is the text between "#" and the first ">" after
                                ' the tag start.
                                color_code = textLines(i + start).Substring(begin_color + To_Begin_str.Length, referer_end - (begin_color + To_Begin_str.Length))
                            End If
                            color_reader = textLines(i + start).IndexOf(To_End_str, begin_color)                              'EndCmdを探す
                            If begin_point < begin_color Then                                   '色を変える前にためた文字をかく
                                str_ = textLines(i + start).Substring(begin_point, begin_color - begin_point)
                                ' Each segment's rectangle is the measured text size, with a width
                                ' limit of 1000, starting from the current x.
                                Rc.Size = New SizeF(Gr.MeasureString(str_, Str_Font, 1000, Fmt))
                                DrawSegment(Gr, Rc, str_, Res.Style.TextColor)
                                ' The next segment starts at the width from
                                ' Helpers.MeasureCharWidth plus one pixel.
                                Rc.Location = New PointF(Rc.Left + Helpers.MeasureCharWidth(Gr, Str_Font, str_) + 1, Rc.Top)
                            End If

                            ' Stops when the ">" is not before "</color>" or there is no
                            ' "</color>" (IndexOf gives -1, which the ">" index always equals or
                            ' exceeds). The tag and the rest of the line are then left undrawn.
                            If (referer_end >= color_reader) OrElse (color_reader >= textLines(i + start).Length) Then    'もし色つけ命令、色消し命令の順序が間違ってるなら
                                Exit While
                            End If
                            str_ = textLines(i + start).Substring(referer_end + 1, color_reader - referer_end - 1)        '色変更命令からカラーが終わるまでの文字列を作る
                            Dim col As Color
                            col = System.Drawing.ColorTranslator.FromHtml("#" + color_code)  'カラーコードを RGB Colorに直す

                            Rc.Size = New SizeF(Gr.MeasureString(str_, Str_Font, 1000, Fmt))        '色がかわっている分を書く。
                            DrawSegment(Gr, Rc, str_, col)
                            Rc.Location = New PointF(Rc.Left + Helpers.MeasureCharWidth(Gr, Str_Font, str_) + 1, Rc.Top)
                            ' The next search starts at the closing tag, so text between two
                            ' coloured runs is drawn by the plain-text step at the top of the next
                            ' pass.
                            begin_color = textLines(i + start).IndexOf(To_Begin_str, color_reader)     '次の色変更命令を探す
                            begin_point = color_reader + To_End_str.Length                      '見始める点を色消し命令の後ろにする
                            ' Trailing plain text is drawn only after the last tag; if another tag
                            ' follows, the loop continues instead.
                            If begin_color = -1 AndAlso begin_point < textLines(i + start).Length Then  '後ろに色付け命令がない時
                                str_ = textLines(i + start).Substring(begin_point, textLines(i + start).Length - begin_point)     '残りの文字列を作る
                                Rc.Size = New SizeF(Gr.MeasureString(str_, Str_Font, 1000, Fmt))
                                DrawSegment(Gr, Rc, str_, Res.Style.TextColor)
                                Rc.Location = New PointF(Rc.Left + Helpers.MeasureCharWidth(Gr, Str_Font, str_) + 1, Rc.Top)
                            End If
                        End While
                    Else
                        ' A line with no markup is drawn in one call across nearly the full
                        ' control width.
                        Rc.Size = New Size(Me.Size.Width - 1, Str_Font.Height + 2)
                        DrawSegment(Gr, Rc, textLines(i + start), Res.Style.TextColor)
                    End If
                End If
            End If
        Next
        ' Refresh repaints Display at once, which lets each animation frame appear even though the
        ' caller sleeps between frames.
        Display.Refresh()
        Str_Font.Dispose()
        Fmt.Dispose()
    End Sub

    Private Sub SetScrollText(ByRef str_ As String)
        Dim Ary_str() As String
        Dim i, page As Integer
        Dim Gr As Graphics
        Dim w, r As Integer

        ' Only CRLF splits lines: a lone LF stays inside a line, and a text ending in CRLF yields
        ' a trailing empty line.
        Ary_str = str_.Replace(vbCrLf, vbNullChar).Split(vbNullChar)
        ReDim textLines(Ary_str.Length - 1)                                                '行数に合わせた描画バッファを作る。
        Res.LineCount = Ary_str.Length                                                      '何行あるか記録
        For i = 0 To Ary_str.Length - 1
            textLines(i) = Ary_str(i)
        Next

        Gr = Graphics.FromImage(Display.Image)                                      '描画するためのグラフィック系を読み込む

        ' With n lines, when n is at most VisibleLines \ 2, the text is drawn once against the
        ' bottom. For example, 10 rows and 3 lines give Space 7, so slots 7 to 9 are filled.
        If (Res.VisibleLines \ 2) > (Ary_str.Length - 1) Then                       '文字列の行数が可読行数の半分より少ない場合
            DrawLines(Gr, 0, Res.VisibleLines - Ary_str.Length)                       '先頭だけ読み込む
        Else                                                                        '文字列の行数が可読行数の半分以上の場合
            'スクロールのアニメーション
            DrawLines(Gr, 0, Res.VisibleLines \ 2)                                    '先頭だけ読み込む

            ' Sleep blocks the calling thread. A whole animation takes about (lines - VisibleLines
            ' \ 2 + 1) * ScrollDelay ms before SetText returns.
            System.Threading.Thread.Sleep(Res.ScrollDelay)
            For page = 1 To Ary_str.Length - Res.VisibleLines \ 2       'readlength/2から読み進めていく。
                If (Res.VisibleLines \ 2 + page) < Res.VisibleLines Then         '開始位置が終端より手前なら読み込み開始位置は先頭となる
                    w = 0
                Else                                                               '読込開始位置が終端を越える場合、'読込開始位置は終端の大きさを越えない。
                    w = Res.VisibleLines \ 2 + page - Res.VisibleLines             '格納開始位置 = スタート + 現在のリード位置 - 格納サイズ
                End If

                r = Res.VisibleLines \ 2 - page

                If (r) < 0 Then r = 0
                DrawLines(Gr, w, r)                                                      '文字列をスクロールするためにフレーム移動する。
                System.Threading.Thread.Sleep(Res.ScrollDelay)
            Next
        End If

        Gr.Dispose()                                                               '解放する
    End Sub

    ''' <summary>
    ''' Keeps the earlier lines and appends the new ones. The view then shows the end of the buffer,
    ''' either at once or by animation.
    ''' </summary>
    Private Sub AppendScrollText(ByRef str_ As String)
        Dim Ary_str() As String
        Dim i As Integer
        Dim Gr As Graphics

        Dim w, r As Integer

        Ary_str = str_.Replace(vbCrLf, vbNullChar).Split(vbNullChar)

        r = 0
        ' Sizing from LineCount rather than the array length means text left in the array after
        ' ResetPage is overwritten.
        ReDim Preserve textLines(Res.LineCount + Ary_str.Length - 1)               '行数に合わせた描画バッファを作る。
        For i = 0 To Ary_str.Length - 1
            textLines(i + Res.LineCount) = Ary_str(i)
        Next

        Gr = Graphics.FromImage(Display.Image)                                      '描画するためのグラフィック系を読み込む
        Res.LineCount = Res.LineCount + Ary_str.Length                              '追加した行数を加える
        Res.AddedLines = Ary_str.Length

        '1回の処理により描画される行数だけ上に上げる
        If (Res.VisibleLines \ 2) > (Res.LineCount - 1) Then                       '文字列の行数が可読行数の半分より少ない場合
            ' The whole buffer still fits in the top half, so it is redrawn against the bottom
            ' with no animation.
            DrawLines(Gr, 0, Res.VisibleLines - (Res.LineCount))                     '先読み込みに必要な文字数を読み込む
        ElseIf (Res.VisibleLines \ 2) >= Res.AddedLines Then                       '最後に書き足した行数が可読域の半分以下
            If Res.VisibleLines >= Res.LineCount Then                              '最初から可読の最後まで書く（アニメーションなし）
                DrawLines(Gr, 0, Res.VisibleLines - (Res.LineCount))
            Else
                DrawLines(Gr, Res.LineCount - Res.VisibleLines, 0)                   '末尾が見える位置で更新する
            End If
        Else
            w = Res.LineCount - Res.AddedLines - Res.VisibleLines \ 2                        '格納開始位置 = スタート + 現在のリード位置 - 格納サイズ
            If (w < 0) Then                                                 '開始位置が先頭を越えるならずらす。
                w = 0
                r = Res.VisibleLines \ 2 - (Res.LineCount - Res.AddedLines)                         'スタートスキップ位置
            End If
            DrawLines(Gr, w, r)
            System.Threading.Thread.Sleep(Res.ScrollDelay)
            For i = 1 To Res.AddedLines - Res.VisibleLines \ 2         'readlength/2から読み進めていく。
                ' Once the old and new lines exceed the view, the start row advances one per
                ' frame, so the last frame ends with the final line at the bottom.
                If (Res.LineCount - Res.AddedLines + Res.VisibleLines \ 2 + i) <= Res.VisibleLines Then      '開始位置が終端より手前なら読み込み開始位置は先頭となる
                    w = 0
                Else                                                           '読込開始位置が終端を越える場合、'読込開始位置は終端の大きさを越えない。
                    w = Res.LineCount - Res.AddedLines + Res.VisibleLines \ 2 + i - Res.VisibleLines       '格納開始位置 = スタート + 現在のリード位置 - 格納サイズ
                End If

                r = Res.VisibleLines - (Res.LineCount - Res.AddedLines) - Res.VisibleLines \ 2 - i

                If (r) < 0 Then r = 0
                DrawLines(Gr, w, r)                                      '文字列をスクロールするためにフレーム移動する。
                System.Threading.Thread.Sleep(Res.ScrollDelay)
            Next
        End If

        Gr.Dispose()                                                               '解放する
    End Sub

    Private Sub SetPageText(ByRef str_ As String)
        Dim Ary_str() As String
        Dim HowManyDrop As Single
        Dim Gr As Graphics
        Dim i As Integer


        Ary_str = str_.Replace(vbCrLf, vbNullChar).Split(vbNullChar)
        ReDim textLines(Ary_str.Length - 1)                                                '行数に合わせた描画バッファを作る。
        Res.LineCount = Ary_str.Length                                                      '何行あるか記録
        Gr = Graphics.FromImage(Display.Image)                                      '描画するためのグラフィック系を読み込む
        For i = 0 To Ary_str.Length - 1
            textLines(i) = Ary_str(i)
        Next

        ' New text is shown from its first line, so the thumb and the wheel start there too.
        Res.Scroll.Index = 0
        Res.Scroll.LastIndex = 0
        DrawLines(Gr, 0)                                                             '先頭から描画

        If (Res.VisibleLines < Res.LineCount) Then                                 '可動域より大きい場合、
            Res.IsScrollable = True                                                 'スクロールバーを表示
            ' The thumb height is the visible share of the track. For example, with a height of
            ' 202, border 1, 10 of 40 lines visible: 200 * 0.25 = 50 px, and ScrollStep = (202 -
            ' 50) / (40 + 1 - 10) ≈ 4.9 px per line.
            HowManyDrop = Res.VisibleLines / Res.LineCount                          'この比率で大きさを決める
            Scrollbar.Location = New Point(Me.Size.Width - Res.ScrollbarWidth - 1, Res.Border.Thickness)
            Scrollbar.Size = New Size(Res.ScrollbarWidth, CInt((Me.Size.Height - Res.Border.Thickness * 2) * HowManyDrop))

            ' The thumb is kept at least 10 px high, and in that case the step is spread over
            ' LineCount - 1 instead.
            If (Scrollbar.Size.Height < 10) Then                                        '大きさの下限チェック
                Scrollbar.Size = New Size(Scrollbar.Size.Width, 10)
                Res.ScrollStep = CSng((Me.Size.Height - Scrollbar.Size.Height) / (Res.LineCount - 1))
            Else
                Res.ScrollStep = CSng((Me.Size.Height - Scrollbar.Size.Height) / (Res.LineCount + 1 - Res.VisibleLines))   '移動間隔を導く
            End If
            Scrollbar.Visible = True

        Else                                                                        'できないなら
            Res.IsScrollable = False                                                'スクロールバーは描画しない
            ' With nothing to scroll, the wheel is switched off. When scrollable, WheelEnabled is
            ' left for the hover handler to set.
            Res.WheelEnabled = False
            Scrollbar.Visible = False

        End If
        Gr.Dispose()
    End Sub

    ''' <summary>
    ''' テキスト向け表示命令
    ''' </summary>
    ''' <param name="str_">描画文字列</param>
    ''' <remarks></remarks>
    Public Sub SetText(ByVal str_ As String)
        ' An empty string is ignored, so clearing the view is done with ResetPage rather than
        ' SetText.
        If (str_ = "") Then Exit Sub
        If Res.Mode = ReportMode.Paged Then
            SetPageText(str_)
        ElseIf Res.LineCount = 0 Then                                               'バッファの初期化がまだなら
            SetScrollText(str_)
        Else                                                                        'バッファが初期化済みならストリームリード
            AppendScrollText(str_)
        End If
    End Sub

    Private Sub ClearBackBmp()
        Dim Gr As Graphics = Graphics.FromImage(Display.Image)

        With Gr
            ' Copies the canvas region the size of the control to the top-left, then draws the
            ' border on top.
            .DrawImage(Res.Style.Canvas, 0, 0, New Rectangle(0, 0, Me.Size.Width, Me.Size.Height), GraphicsUnit.Pixel) '背景画像を描画
            Helpers.DrawBorder(Gr, Me.Size.Width, Me.Size.Height, Res.Border.Thickness, Res.Border.Color)

            Gr.Dispose()                                                                           'グラフィック系を解放する
        End With

    End Sub

    ''' <summary>
    ''' テキストを全て消去しビューを初期化する
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetPage()
        Res.AddedLines = 0
        ' With LineCount at 0, later draws skip the old buffer contents and the next
        ' scrolling-mode SetText starts a new buffer. With no text there is nothing to scroll.
        Res.LineCount = 0
        Res.IsScrollable = False
        Res.WheelEnabled = False
        Res.Scroll.Index = 0
        Res.Scroll.LastIndex = 0
        ' Leaves only background and border, since ClearBackBmp draws no text.
        ClearBackBmp()                                                                         '背景の再設定（＋画像のクリア）
        Scrollbar.Visible = False
        Display.Refresh()
    End Sub

    '==============================================================
    'マウスイベント
    '==============================================================

    Private Sub Display_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Display.Click
        If (Res.Mode = ReportMode.Paged) Then
            RaiseEvent Clicked()
        End If
    End Sub


    '========================================================================================================================
    Private Sub Display_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Display.MouseLeave

        ' Stops wheel scrolling once the pointer leaves; hovering again re-enables it.
        Res.WheelEnabled = False


    End Sub

    Private Sub Display_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Display.MouseMove
        ' In paged mode with a thumb shown, hovering
        ' gives Display focus so wheel messages reach it; leaving turns the wheel off again.
        If (Res.Mode <> ReportMode.Scrolling) Then
            If Res.IsScrollable Then
                Display.Focus()
                Res.WheelEnabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Storing the press offset inside the thumb keeps the same thumb point under the cursor while
    ''' dragging.
    ''' </summary>
    Private Sub Scrollbar_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Scrollbar.MouseDown
        Res.Scroll.IsDragging = True
        Res.Scroll.DragStartY = e.Y
    End Sub

    Private Sub Scrollbar_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Scrollbar.MouseMove
        If (Not Res.Scroll.IsDragging) Then Exit Sub
        Dim tp_point As Point

        ' The cursor is converted into Display's client space, where the thumb's top is the cursor
        ' y minus DragStartY.
        tp_point = Display.PointToClient(Cursor.Position)
        ' Moves above the border or below the bottom limit are ignored, so the thumb stays at its
        ' last valid position.
        If (tp_point.Y - Res.Scroll.DragStartY <= Res.Border.Thickness) Then Exit Sub
        If (tp_point.Y - Res.Scroll.DragStartY <= Me.Size.Height - Scrollbar.Size.Height) Then
            Scrollbar.Location = New Point(Scrollbar.Location.X, tp_point.Y - Res.Scroll.DragStartY)
            ' Converts the thumb's top into a line. For example, with a step of 4.9, a top of 50
            ' and border 1, Fix(49 / 4.9) = 10.
            Res.Scroll.Index = CInt(Fix((Scrollbar.Location.Y - Res.Border.Thickness) / Res.ScrollStep))              '今のつまみの位置に即して読込開始行を計算する
            ' Clamped so the last page is full rather than leaving blank rows at the bottom.
            If (Res.Scroll.Index + Res.VisibleLines > Res.LineCount) Then Res.Scroll.Index = Res.LineCount - Res.VisibleLines  '描画行数（終端 - 可動域）を越えてスクロールしない
            If (Res.Scroll.Index <> Res.Scroll.LastIndex) Then
                Dim Gr As Graphics = Graphics.FromImage(Display.Image)

                DrawLines(Gr, Res.Scroll.Index)
                Display.Refresh()
                Res.Scroll.LastIndex = Res.Scroll.Index
                Gr.Dispose()
            End If
        End If
    End Sub

    Private Sub Scrollbar_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Scrollbar.MouseUp
        Res.Scroll.IsDragging = False
        ' Drags stop short of the exact ends, so the thumb is snapped flush to the top or bottom
        ' when the line is at either end.
        If Res.Scroll.Index = 0 Then
            Scrollbar.Location = New Point(Scrollbar.Location.X, Res.Border.Thickness)
        ElseIf Res.Scroll.Index = Res.LineCount - Res.VisibleLines Then
            Scrollbar.Location = New Point(Scrollbar.Left, Me.Size.Height - Scrollbar.Height - Res.Border.Thickness)
        End If
    End Sub

    Private Sub Display_MouseWheel(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Display.MouseWheel
        If (Not Res.WheelEnabled) Then Exit Sub
        ' Each wheel event moves one line, whatever the size of e.Delta.
        If (e.Delta < 0) Then                 '下スクロールなら
            If (Res.Scroll.Index = Res.LineCount - Res.VisibleLines + 1) Then Exit Sub
            ' When the next step would reach the last page, the index is clamped there and the
            ' thumb is placed at the bottom.
            If (Res.LineCount <= Res.VisibleLines + Res.Scroll.Index + 1) Then
                Res.Scroll.Index = Res.LineCount - Res.VisibleLines
                Scrollbar.Location = New Point(Scrollbar.Location.X, Me.Size.Height - Scrollbar.Size.Height)
            Else
                Res.Scroll.Index += 1
                ' Thumb top = border + Fix(step * index). For example, with step 4.9 and index 3,
                ' that is 1 + 14 = 15.
                Scrollbar.Location = New Point(Scrollbar.Location.X, Res.Border.Thickness + Fix(Res.ScrollStep * Res.Scroll.Index))
            End If
        Else
            If (Res.Scroll.Index = 0) Then Exit Sub
            If (Res.Scroll.Index - 1 <= 0) Then
                Res.Scroll.Index = 0
                Scrollbar.Location = New Point(Scrollbar.Location.X, Res.Border.Thickness)

            Else
                Res.Scroll.Index -= 1
                Scrollbar.Location = New Point(Scrollbar.Location.X, Res.Border.Thickness + Fix(Res.ScrollStep * Res.Scroll.Index))
            End If
        End If
        ' Redraws on every accepted wheel event, including one that only clamps to an end.
        Dim Gr As Graphics = Graphics.FromImage(Display.Image)
        DrawLines(Gr, Res.Scroll.Index)
        Gr.Dispose()
        Display.Refresh()
    End Sub
End Class
