''' <summary>
''' Draws a progress gauge into the bitmap held by Display: a full-size primary bar image, a
''' secondary bar image cropped to the filled share of the width, a border and a centred caption, in
''' that order. Every setting lives in the single state field. Each public setter stores its value,
''' and it repaints Display only after a backdrop has been supplied through SetBackdrop or
''' SetBackdropWithValue. Colour and alpha setters first rebuild the matching bar bitmap from that
''' backdrop through Helpers.ApplyAlphaMatrix. Clicking Display raises Changed.
''' </summary>
Public Class ProgressGauge

#Region "フィールド"
    ''' <summary>
    ''' The Value setter keeps Value within Minimum..Maximum. In DrawText, ShowPercent and ShowValue
    ''' together pick one of four caption layouts, whatever the inline notes on them say.
    ''' </summary>
    Private Structure RangeSettings
        Public Maximum As Integer   'MAX
        Public Minimum As Integer   'MIN
        Public Value As Integer   'この時の描画値。
        Public Caption As String   '表示したいメッセージ
        Public ShowPercent As Boolean   'メッセージとパーセント同時表示フラグ
        Public ShowValue As Boolean   'パーセントのみ表示フラグ
        Public TextColor As Color     '表示メッセージカラー
        Public FontSize As Integer  '表示サイズ
    End Structure
    ''' <summary>
    ''' BorderWidth is the pen width in pixels. A value of zero or less makes DrawBorder draw
    ''' nothing.
    ''' </summary>
    Private Structure BorderSettings    '枠情報
        Public BorderColor As Color
        Public BorderWidth As Integer  '線の太さ
    End Structure
    ''' <summary>
    ''' DrawBars crops this bar's Image to the filled width. RebuildSecondaryBar refreshes it
    ''' whenever Color or Alpha changes after the backdrop is set.
    ''' </summary>
    Private Structure SecondaryLayer    '進捗バー情報
        Public Image As Bitmap
        Public Color As System.Drawing.Color
        '0～100まで（％）
        Public Alpha As Integer

    End Structure
    ''' <summary>
    ''' Backdrop doubles as the gate for all drawing: while it is Nothing, setters only store
    ''' values.
    ''' </summary>
    Private Structure GaugeState
        Friend Range As RangeSettings
        Friend Primary As PrimaryLayer
        Friend Secondary As SecondaryLayer
        Friend Border As BorderSettings
        Friend Backdrop As Image  '背景画像
    End Structure
    ''' <summary>
    ''' DrawBars paints this bar's Image over the whole control, underneath the secondary bar.
    ''' </summary>
    Private Structure PrimaryLayer    'バー情報
        Public Image As Bitmap    'バーイメージ
        Public Color As System.Drawing.Color
        Public Alpha As Integer

    End Structure
    ''' <summary>
    ''' This is a value-type field, so the setters change its nested members in place through
    ''' Me.state.
    ''' </summary>
    Private state As GaugeState
#End Region
#Region "公開イベント"
#Region "公開プロパティ"
    ''' <summary>
    ''' Returns Display.Image itself, which is the bitmap that Redraw and SetBackdrop paint into.
    ''' </summary>
    Public Shadows ReadOnly Property CurrentBitmap() As Bitmap
        Get
            Return Display.Image
        End Get
    End Property

#End Region
#Region "進捗"
    ''' <summary>
    ''' Lowering Maximum below the current Value pulls Value down: Value 80 with Maximum set to 50
    ''' leaves Value 50. This setter never compares Maximum with Minimum.
    ''' </summary>
    Public Shadows Property Maximum() As Integer
        Get
            Return Me.state.Range.Maximum
        End Get
        Set(ByVal newValue As Integer)
            Me.state.Range.Maximum = newValue
            If Me.state.Range.Value > Me.state.Range.Maximum Then
                Me.state.Range.Value = Me.state.Range.Maximum
            End If
            ' Without a backdrop the new setting is only stored, and the first SetBackdrop call
            ' draws it.
            If Me.state.Backdrop IsNot Nothing Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Raising Minimum above the current Value pushes Value up: Value 10 with Minimum set to 20
    ''' leaves Value 20.
    ''' </summary>
    Public Shadows Property Minimum() As Integer
        Get
            Return Me.state.Range.Minimum
        End Get
        Set(ByVal newValue As Integer)
            Me.state.Range.Minimum = newValue
            If Me.state.Range.Value < Me.state.Range.Minimum Then
                Me.state.Range.Value = Me.state.Range.Minimum
            End If
            If Me.state.Backdrop IsNot Nothing Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Shadows Property Value() As Integer
        Get
            Return Me.state.Range.Value
        End Get
        Set(ByVal newValue As Integer)
            ' The new value is stored first and then clamped. With a range of 0..100, setting 120
            ' keeps 100 and setting -5 keeps 0.
            Me.state.Range.Value = newValue
            If Me.state.Range.Value > Me.state.Range.Maximum Then
                Me.state.Range.Value = Me.state.Range.Maximum
            ElseIf Me.state.Range.Value < Me.state.Range.Minimum Then
                Me.state.Range.Value = Me.state.Range.Minimum
            End If

            If Me.state.Backdrop IsNot Nothing Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    ''' <summary>
    ''' DrawText joins Caption with &amp;, so a Nothing caption adds no text to the combined
    ''' layouts.
    ''' </summary>
    Public Shadows Property Caption() As String
        Get
            Return Me.state.Range.Caption
        End Get
        Set(ByVal newValue As String)
            Me.state.Range.Caption = newValue
            If Me.state.Backdrop IsNot Nothing Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Shadows Property ShowPercent() As Boolean
        Get
            Return Me.state.Range.ShowPercent
        End Get
        Set(ByVal newValue As Boolean)
            Me.state.Range.ShowPercent = newValue
            If Me.state.Backdrop IsNot Nothing Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Shadows Property ShowValue() As Boolean
        Get
            Return Me.state.Range.ShowValue
        End Get
        Set(ByVal newValue As Boolean)
            Me.state.Range.ShowValue = newValue
            If Me.state.Backdrop IsNot Nothing Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    ''' <summary>
    ''' DrawText builds a new Font each time from the control's Font family at this size, in points.
    ''' </summary>
    Public Shadows Property FontSize() As Integer
        Get
            Return Me.state.Range.FontSize
        End Get
        Set(ByVal newValue As Integer)
            Me.state.Range.FontSize = newValue
            If Me.state.Backdrop IsNot Nothing Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property

#End Region
#Region "枠"
    ''' <summary>
    ''' Changing the width only redraws, because DrawBorder reads it on every pass.
    ''' </summary>
    Public Shadows Property BorderWidth() As Integer
        Get
            Return Me.state.Border.BorderWidth
        End Get
        Set(ByVal newValue As Integer)
            Me.state.Border.BorderWidth = newValue
            If Me.state.Backdrop IsNot Nothing Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Shadows Property BorderColor() As Color
        Get
            Return Me.state.Border.BorderColor
        End Get
        Set(ByVal newValue As Color)
            Me.state.Border.BorderColor = newValue
            If Me.state.Backdrop IsNot Nothing Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
#End Region
    Public Shadows Property TextColor() As Color
        Get
            Return Me.state.Range.TextColor
        End Get
        Set(ByVal newValue As Color)
            Me.state.Range.TextColor = newValue
            If Me.state.Backdrop IsNot Nothing Then
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Colour and alpha changes rebuild the bar bitmap before redrawing, because DrawBars only
    ''' copies the stored bar images.
    ''' </summary>
    Public Shadows Property PrimaryColor() As Color
        Get
            Return Me.state.Primary.Color
        End Get
        Set(ByVal newValue As Color)
            Me.state.Primary.Color = newValue
            If Me.state.Backdrop IsNot Nothing Then
                RebuildPrimaryBar()
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same order as PrimaryColor: rebuild the secondary bar image, then redraw and refresh.
    ''' </summary>
    Public Shadows Property SecondaryColor() As Color
        Get
            Return Me.state.Secondary.Color
        End Get
        Set(ByVal newValue As Color)
            Me.state.Secondary.Color = newValue


            If Me.state.Backdrop IsNot Nothing Then
                RebuildSecondaryBar()
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    ''' <summary>
    ''' The new alpha takes effect through RebuildPrimaryBar, which passes it to
    ''' Helpers.ApplyAlphaMatrix.
    ''' </summary>
    Public Shadows Property PrimaryAlpha() As Integer
        Get
            Return Me.state.Primary.Alpha
        End Get
        Set(ByVal newValue As Integer)
            Me.state.Primary.Alpha = newValue
            If Me.state.Backdrop IsNot Nothing Then
                RebuildPrimaryBar()
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Shadows Property SecondaryAlpha() As Integer
        Get
            Return Me.state.Secondary.Alpha
        End Get
        Set(ByVal newValue As Integer)
            Me.state.Secondary.Alpha = newValue
            If Me.state.Backdrop IsNot Nothing Then
                RebuildSecondaryBar()
                Redraw()
                Display.Refresh()
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Both constructors run this after creating the bitmaps. Both caption flags start True, so the
    ''' first caption is Caption plus the percent; Caption itself stays Nothing until set.
    ''' </summary>
    Private Sub InitializeDefaults()
        Me.state.Range.Maximum = 100             'MAX
        Me.state.Range.Minimum = 0                  'MIN
        Me.state.Range.Value = 0                  'この時の描画値。
        Me.state.Range.TextColor = Color.Gold     '表示メッセージカラー
        Me.state.Range.FontSize = 9                '表示サイズ
        Me.state.Range.ShowValue = True
        Me.state.Range.ShowPercent = True
        Me.state.Border.BorderColor = Color.Gold  'バー枠色
        Me.state.Border.BorderWidth = 1                  '枠の太さ
        Me.state.Primary.Alpha = 50                 '透明度
        Me.state.Primary.Color = Color.Blue   'バー色
        Me.state.Secondary.Alpha = 50                 '透明度
        Me.state.Secondary.Color = Color.Orange   '進捗バー色
    End Sub

#Region "コンストラクタ"
    Public Sub New()
        ' この呼び出しは、Windows フォーム デザイナーで必要です。
        InitializeComponent()
        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        ' The same bitmaps and defaults as the sized constructor, at the size the designer gives.
        Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        ' These bitmaps are sized once from Me.Size, and nothing in this class recreates them.
        Me.state.Primary.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        Me.state.Secondary.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        InitializeDefaults()
    End Sub
    ''' <summary>
    ''' Both constructors create the display and bar bitmaps and set the defaults. The drawing
    ''' paths use all of them.
    ''' </summary>
    Public Sub New(ByVal position As Point, ByVal dimensions As Size)
        ' この呼び出しは、Windows フォーム デザイナーで必要です。
        InitializeComponent()
        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.Location = position
        ' Size is assigned before the bitmaps are created so they take the requested dimensions.
        Me.Size = dimensions

        Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)

        Me.state.Primary.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        Me.state.Secondary.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        InitializeDefaults()
    End Sub
#End Region
#Region "描画処理"
    ''' <summary>
    ''' The order matters: the bars go down first, then the border is drawn over them, then the text
    ''' on top. Display.Image is not cleared first, so each pass draws over what is already there.
    ''' </summary>
    Private Sub Redraw()
        Dim g As Graphics = Graphics.FromImage(Display.Image)
        DrawBars(g)
        DrawBorder(g)
        DrawText(g)
        g.Dispose()
    End Sub

#End Region
#Region "background画像set"
    ''' <summary>
    ''' Only the first call has any effect, and later calls are ignored. Both bars are rebuilt here
    ''' because the colour and alpha setters skipped that step while Backdrop was Nothing. The
    ''' drawing steps then match Redraw.
    ''' </summary>
    Public Sub SetBackdrop(ByRef backdropImage As Image)
        If Me.state.Backdrop Is Nothing Then
            Me.state.Backdrop = backdropImage
            RebuildPrimaryBar()
            RebuildSecondaryBar()
            Dim g As Graphics = Graphics.FromImage(Display.Image)
            DrawBars(g)
            DrawBorder(g)
            DrawText(g)
            g.Dispose()
            Display.Refresh()
        End If


    End Sub
    Public Sub SetBackdropWithValue(ByRef backdropImage As Image, ByVal initialValue As Integer)
        If Me.state.Backdrop Is Nothing Then
            ' Value is set while Backdrop is still Nothing, so the setter only clamps it without
            ' drawing. For example, 150 with Maximum 100 becomes 100, and the whole gauge is drawn
            ' once below.
            Me.Value = initialValue

            Me.state.Backdrop = backdropImage
            RebuildPrimaryBar()
            RebuildSecondaryBar()
            Dim g As Graphics = Graphics.FromImage(Display.Image)
            DrawBars(g)
            DrawBorder(g)
            DrawText(g)
            g.Dispose()
            Display.Refresh()
        End If


    End Sub
#End Region
#Region "バー色生成"
    ''' <summary>
    ''' Hands Helpers.ApplyAlphaMatrix the backdrop, this bar's bitmap, the control's Location and
    ''' Size, and the bar's colour and alpha. It is reached only once Backdrop is set.
    ''' </summary>
    Private Sub RebuildPrimaryBar()
        Helpers.ApplyAlphaMatrix(Me.state.Backdrop, Me.state.Primary.Image, Me.Location, Me.Size, Me.state.Primary.Color, Me.state.Primary.Alpha)

    End Sub
    Private Sub RebuildSecondaryBar()
        Helpers.ApplyAlphaMatrix(Me.state.Backdrop, Me.state.Secondary.Image, Me.Location, Me.Size, Me.state.Secondary.Color, Me.state.Secondary.Alpha)

    End Sub
#End Region
#Region "枠"
    Private Sub DrawBorder(ByRef g As Graphics)

        If Me.state.Border.BorderWidth > 0 Then
            Dim p As Pen = New Pen(Me.state.Border.BorderColor, Me.state.Border.BorderWidth)
            ' Subtracting the pen width keeps the right and bottom edges of a thick pen inside the
            ' bitmap. On a 200×20 gauge with width 2, the rectangle is 198×18.
            g.DrawRectangle(p, 0, 0, Me.Size.Width - Me.state.Border.BorderWidth, Me.Size.Height - Me.state.Border.BorderWidth)
            p.Dispose()
        End If
    End Sub
#End Region
#Region "バー"

    ''' <summary>
    ''' Value's distance from Minimum over the range span, in percent, truncated toward zero. With
    ''' Minimum 50 and Maximum 150, a Value of 60 gives 10. An empty range (Maximum equal to
    ''' Minimum) counts as 0.
    ''' </summary>
    Private Function FilledPercent() As Integer
        Return If(Me.state.Range.Maximum = Me.state.Range.Minimum, 0, CInt(Fix((Me.state.Range.Value - Me.state.Range.Minimum) / (Me.state.Range.Maximum - Me.state.Range.Minimum) * 100)))
    End Function

    ''' <summary>
    ''' Both bars are copied from the top-left of their bitmaps using source rectangles, so the
    ''' secondary bar is cropped rather than scaled.
    ''' </summary>
    Private Sub DrawBars(ByRef g As Graphics)
        Dim rect0 As Rectangle = New Rectangle(0, 0, Me.Size.Width, Me.Size.Height)
        g.DrawImage(Me.state.Primary.Image, 0, 0, rect0, GraphicsUnit.Pixel)

        ' The bar fills that share of Width: 10 percent is 20 pixels of a 200-pixel gauge.
        Dim percent As Integer = FilledPercent()
        ' At 0 percent only the primary bar shows.
        If percent > 0 Then
            ' Integer division floors the width: 66 percent of a 150-pixel gauge is 9900 \ 100 =
            ' 99 pixels.
            Dim rect1 As Rectangle = New Rectangle(0, 0, percent * Me.Size.Width \ 100, Me.Size.Height)
            g.DrawImage(Me.state.Secondary.Image, 0, 0, rect1, GraphicsUnit.Pixel)
        End If

    End Sub
#End Region
#Region "文字列"
    Private Sub DrawText(ByRef g As Graphics)
        Dim textFormat As New StringFormat
        textFormat.Alignment = StringAlignment.Center
        textFormat.LineAlignment = StringAlignment.Center

        Dim rect As New RectangleF(0, 0, Me.Size.Width, Me.Size.Height)
        Dim textBrush As New SolidBrush(Me.state.Range.TextColor)

        Dim textFont As New Font(Me.Font.Name, Me.state.Range.FontSize)
        ' DrawBars takes the same FilledPercent, so the caption and the bar agree. For example, 2
        ' of 3 gives 66.67, which Fix turns into 66.
        Dim percent As Integer = FilledPercent()
        Dim outStr As String
        ' With both flags set the caption reads as Caption, a space, then the percent and ％. With
        ' ShowPercent alone the text is empty. With ShowValue alone it is Caption, a space and the
        ' raw Value, for example 2 rather than 66. With neither flag it is Caption alone.
        If Me.state.Range.ShowPercent Then

            If Me.state.Range.ShowValue Then
                outStr = Me.state.Range.Caption & " " & percent.ToString & "％"
            Else
                outStr = ""
            End If
        Else
            If Not Me.state.Range.ShowValue Then
                outStr = Me.state.Range.Caption
            Else
                outStr = Me.state.Range.Caption & " " & Me.state.Range.Value
            End If
        End If
        ' The layout rectangle covers the whole control, and the format centres the text both
        ' across and down.
        g.DrawString(outStr, textFont, textBrush, rect, textFormat)

        textBrush.Dispose()
        textFont.Dispose()
        textFormat.Dispose()
    End Sub
#End Region
    ''' <summary>
    ''' Changed carries no arguments, and in this class only Display_Click raises it; the property
    ''' setters never do.
    ''' </summary>
    Public Delegate Sub ValueChangedHandler()
    Public Event Changed As ValueChangedHandler
    Private Sub Display_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Display.Click
        RaiseEvent Changed()
    End Sub
End Class
