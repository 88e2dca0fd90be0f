''' <summary>
''' A user control that draws a button-like label from one source image. It keeps three tinted
''' copies of that image (normal, highlight and shadow) plus a fourth image used when the label is
''' inactive, and paints one of them onto the Display control's bitmap with a border and caption on
''' top. SetImage must be called once before any of this happens; until then, setters only store
''' values. Mouse handlers on Display update hover and toggle state in _Style, repaint, and raise
''' the public events and sound requests.
''' </summary>
Public Class GraphicalLabel

#Region "イベント"
    ''' <summary>
    ''' Each delegate below backs the public event of the matching name; only SoundRequested carries
    ''' data.
    ''' </summary>
    Public Delegate Sub SoundRequestedHandler(ByVal SoundName As String)
    Public Delegate Sub HoveredHandler()
    Public Delegate Sub LeftClickedHandler()
    Public Delegate Sub RightClickedHandler()
    Public Delegate Sub MouseLeftHandler()

    ''' <summary>
    ''' The sound names raised are "mousemove" on hover and "click" on a left or right click. The host
    ''' maps them to sounds.
    ''' </summary>
    Public Event SoundRequested As SoundRequestedHandler
    Public Event Hovered As HoveredHandler
    ''' <summary>
    ''' LeftClicked and RightClicked are raised from Disp_MouseUp on button release, not from the
    ''' Click event, and before the toggle state is updated for that release.
    ''' </summary>
    Public Event LeftClicked As LeftClickedHandler
    Public Event MouseLeft As MouseLeftHandler
    Public Event RightClicked As RightClickedHandler
#End Region

#Region "プロパティー"
    ''' <summary>
    ''' All appearance and state lives in this one structure. Because RenderState and its parts are
    ''' value types, the code changes them in place through this field; copying _Style or a part
    ''' into a local and changing the copy would leave the label unchanged.
    ''' </summary>
    Private _Style As RenderState

    Private Structure BorderSettings
        Public Color As System.Drawing.Color
        Public Width As Integer
    End Structure

    Private Structure LabelStyle
        Public Text As String
        Public Color As System.Drawing.Color
        Public FontSize As Integer
        Public Bold As Boolean
        Public Format As System.Drawing.StringFormat
        ''' <summary>
        ''' Label.Image is the layer drawn while the label is inactive. SetImage builds it once with
        ''' black and width 50, and no setter rebuilds it.
        ''' </summary>
        Public Image As System.Drawing.Bitmap
    End Structure

    Private Structure ShadowStyle
        Public Color As System.Drawing.Color
        Public Image As System.Drawing.Bitmap
        Public Width As Integer
    End Structure

    ''' <summary>
    ''' Normal, Highlight and Shadow have the same shape: a color and width that are passed to
    ''' Helpers.ApplyAlphaMatrix, and the bitmap it is given to work on. Border and Label are
    ''' applied at paint time instead.
    ''' </summary>
    Private Structure RenderState
        Public Shadow As ShadowStyle
        Public Normal As NormalStyle
        Public Border As BorderSettings
        Public Highlight As HighlightStyle
        Public Label As LabelStyle
        Public SourceImage As System.Drawing.Image
        Public IsToggled As Boolean
        Public StickyMode As Boolean
        Public ToggleEnabled As Boolean
        Public SoundEnabled As Boolean
        Public Enabled As Boolean
        Public IsHovered As Boolean
    End Structure

    Private Structure HighlightStyle
        Public Color As System.Drawing.Color
        Public Image As System.Drawing.Bitmap
        Public Width As Integer
    End Structure

    Private Structure NormalStyle
        Public Color As System.Drawing.Color
        Public Image As System.Drawing.Bitmap
        Public Width As Integer
    End Structure
#End Region

#Region "スタイル設定"
    ''' <summary>
    ''' Sets only colors, widths, text format and flags, never the layer bitmaps, so the
    ''' constructors create those themselves. Label.Format must be created here, because the
    ''' TextAlignment property reads it without a null check.
    ''' </summary>
    Private Sub _SetStyle()
        _Style.Normal.Color = Color.Blue
        _Style.Normal.Width = 50
        _Style.Shadow.Color = Color.Orange
        _Style.Shadow.Width = 50
        _Style.Highlight.Color = Color.Green
        _Style.Highlight.Width = 50
        _Style.Label.Format = New System.Drawing.StringFormat()
        _Style.Label.Format.LineAlignment = StringAlignment.Center
        _Style.Label.Format.Alignment = StringAlignment.Center
        _Style.Label.FontSize = 9
        _Style.Label.Bold = False
        _Style.Label.Color = Color.Gold
        _Style.Border.Width = 1
        _Style.Border.Color = Color.Gold
        _Style.IsToggled = False
        _Style.Enabled = True
        _Style.ToggleEnabled = False
        _Style.SoundEnabled = True
        _Style.StickyMode = False
        _Style.IsHovered = False
    End Sub
#End Region

#Region "入力プロパティー"
    ''' <summary>
    ''' Returns the same bitmap the paint methods draw into, so each later repaint changes the image
    ''' a caller already holds.
    ''' </summary>
    Public ReadOnly Property CurrentImage As System.Drawing.Bitmap
        Get
            Return CType(Display.Image, Bitmap)
        End Get
    End Property

    ''' <summary>
    ''' All layer setters follow one pattern: store the value, then rebuild only the matching layer
    ''' and repaint if SetImage has run. Before that, the value just waits in _Style and is used
    ''' when SetImage builds the layers.
    ''' </summary>
    Public Property ShadowWidth As Integer
        Get
            Return _Style.Shadow.Width
        End Get
        Set(ByVal value As Integer)
            _Style.Shadow.Width = value
            If _Style.SourceImage IsNot Nothing Then
                _BuildShadowLayer()
                _Repaint()
                Display.Refresh()
            End If
        End Set
    End Property

    Public Property ShadowColor As System.Drawing.Color
        Get
            Return _Style.Shadow.Color
        End Get
        Set(ByVal value As System.Drawing.Color)
            _Style.Shadow.Color = value
            If _Style.SourceImage IsNot Nothing Then
                _BuildShadowLayer()
                _Repaint()
                Display.Refresh()
            End If
        End Set
    End Property

    Public Property HighlightWidth As Integer
        Get
            Return _Style.Highlight.Width
        End Get
        Set(ByVal value As Integer)
            _Style.Highlight.Width = value
            If _Style.SourceImage IsNot Nothing Then
                _BuildHighlightLayer()
                _Repaint()
                Display.Refresh()
            End If
        End Set
    End Property

    Public Property HighlightColor As System.Drawing.Color
        Get
            Return _Style.Highlight.Color
        End Get
        Set(ByVal value As System.Drawing.Color)
            _Style.Highlight.Color = value
            If _Style.SourceImage IsNot Nothing Then
                _BuildHighlightLayer()
                _Repaint()
                Display.Refresh()
            End If
        End Set
    End Property

    Public Property NormalWidth As Integer
        Get
            Return _Style.Normal.Width
        End Get
        Set(ByVal value As Integer)
            _Style.Normal.Width = value
            If _Style.SourceImage IsNot Nothing Then
                _BuildNormalLayer()
                _Repaint()
                Display.Refresh()
            End If
        End Set
    End Property

    Public Property NormalColor As System.Drawing.Color
        Get
            Return _Style.Normal.Color
        End Get
        Set(ByVal value As System.Drawing.Color)
            _Style.Normal.Color = value
            If _Style.SourceImage IsNot Nothing Then
                _BuildNormalLayer()
                _Repaint()
                Display.Refresh()
            End If
        End Set
    End Property

#Region "枠線関連"
    ''' <summary>
    ''' Border and caption settings need no layer rebuild, because _PaintBorderLine and
    ''' _PaintLabelStr read them on every repaint.
    ''' </summary>
    Public Property BorderColor As System.Drawing.Color
        Get
            Return _Style.Border.Color
        End Get
        Set(ByVal value As System.Drawing.Color)
            _Style.Border.Color = value
            If _Style.SourceImage IsNot Nothing Then
                _Repaint()
                Display.Refresh()
            End If
        End Set
    End Property

    Public Property BorderWidth As Integer
        Get
            Return _Style.Border.Width
        End Get
        Set(ByVal value As Integer)
            _Style.Border.Width = value
            If _Style.SourceImage IsNot Nothing Then
                _Repaint()
                Display.Refresh()
            End If
        End Set
    End Property
#End Region

#Region "ラベル文字列関連"
    Public Property Caption As String
        Get
            Return _Style.Label.Text
        End Get
        Set(ByVal value As String)
            _Style.Label.Text = value
            If _Style.SourceImage IsNot Nothing Then
                _Repaint()
                Display.Refresh()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only the horizontal alignment is exposed; LineAlignment stays Center, as set in _SetStyle.
    ''' </summary>
    Public Property TextAlignment As System.Drawing.StringAlignment
        Get
            Return _Style.Label.Format.Alignment
        End Get
        Set(ByVal value As System.Drawing.StringAlignment)
            _Style.Label.Format.Alignment = value
            If _Style.SourceImage IsNot Nothing Then
                _Repaint()
                Display.Refresh()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Used as the em size in the Font constructor's default unit (points), with the family taken
    ''' from the control's own Font.
    ''' </summary>
    Public Property FontSize As Integer
        Get
            Return _Style.Label.FontSize
        End Get
        Set(ByVal value As Integer)
            _Style.Label.FontSize = value
            If _Style.SourceImage IsNot Nothing Then
                _Repaint()
                Display.Refresh()
            End If
        End Set
    End Property

    Public Property FontBold As Boolean
        Get
            Return _Style.Label.Bold
        End Get
        Set(ByVal value As Boolean)
            _Style.Label.Bold = value
            If _Style.SourceImage IsNot Nothing Then
                _Repaint()
                Display.Refresh()
            End If
        End Set
    End Property

    Public Property TextColor As System.Drawing.Color
        Get
            Return _Style.Label.Color
        End Get
        Set(ByVal value As System.Drawing.Color)
            _Style.Label.Color = value
            If _Style.SourceImage IsNot Nothing Then
                _Repaint()
                Display.Refresh()
            End If
        End Set
    End Property
#End Region

#Region "状態"
    ''' <summary>
    ''' Setting True from code shows the shadow layer whenever the pointer is not over the label. In
    ''' sticky mode, this setter is the only way to clear the toggle.
    ''' </summary>
    Public Property IsToggled As Boolean
        Get
            Return _Style.IsToggled
        End Get
        Set(ByVal value As Boolean)
            _Style.IsToggled = value
            If _Style.SourceImage IsNot Nothing Then
                _Repaint()
                Display.Refresh()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps to _Style.Enabled. When it is False, the inactive layer is shown and every mouse
    ''' handler returns at once.
    ''' </summary>
    Public Property IsActive As Boolean
        Get
            Return _Style.Enabled
        End Get
        Set(ByVal value As Boolean)
            _Style.Enabled = value
            If _Style.SourceImage IsNot Nothing Then
                _Repaint()
                Display.Refresh()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Has no repaint, because it only matters inside Disp_MouseUp.
    ''' </summary>
    Public Property StickyMode As Boolean
        Get
            Return _Style.StickyMode
        End Get
        Set(ByVal value As Boolean)
            _Style.StickyMode = value
        End Set
    End Property

    ''' <summary>
    ''' When False, mouse clicks never change IsToggled; only the IsToggled property can.
    ''' </summary>
    Public Property ToggleEnabled As Boolean
        Get
            Return _Style.ToggleEnabled
        End Get
        Set(ByVal value As Boolean)
            _Style.ToggleEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' マウスイベント時に音を鳴らす
    ''' </summary>
    Public Property SoundEnabled As Boolean
        Get
            Return _Style.SoundEnabled
        End Get
        Set(ByVal value As Boolean)
            _Style.SoundEnabled = value
        End Set
    End Property
#End Region
#End Region

#Region "Constructors"
    Public Sub New()
        InitializeComponent()
        ' The same bitmaps and style as the sized constructor, at the size the designer gives.
        Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        _Style.Normal.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        _Style.Highlight.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        _Style.Shadow.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        _Style.Label.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        ' Runs after the bitmaps are made, and leaves them untouched.
        _SetStyle()
    End Sub

    ''' <summary>
    ''' Both constructors create the layer bitmaps and apply the default style. The bitmaps take
    ''' the size at construction, and later resizes do not recreate them.
    ''' </summary>
    Public Sub New(ByVal Location As System.Drawing.Point, ByVal Size As System.Drawing.Size)
        InitializeComponent()
        ' Location and Size are set before the bitmaps are made, so the bitmaps take the passed
        ' size. Location is later passed to every ApplyAlphaMatrix call.
        Me.Location = Location
        Me.Size = Size
        Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        'スタイル設定
        With _Style
            .Normal.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
            .Highlight.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
            .Shadow.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
            .Label.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        End With
        _SetStyle()
    End Sub
#End Region

#Region "Public Method"
    ''' <summary>
    ''' Takes effect only on the first call: after that SourceImage is no longer Nothing and later
    ''' calls do nothing. The reference is stored, not copied, and pict2 is never reassigned despite
    ''' ByRef.
    ''' </summary>
    Public Sub SetImage(ByRef pict2 As Image)
        If _Style.SourceImage Is Nothing Then
            _Style.SourceImage = pict2
            _BuildNormalLayer()
            _BuildHighlightLayer()
            _BuildShadowLayer()

            ' Draws into the Display bitmap that a constructor created, so its size is the control
            ' size at construction time.
            Dim g As System.Drawing.Graphics = Graphics.FromImage(Display.Image)
            _PaintNewImage(g)
            ' Here the caption is drawn before the border, while _Repaint draws the border
            ' first, so they overlap differently on the first paint.
            _PaintLabelStr(g)
            _PaintBorderLine(g)

            ' Builds the inactive layer only after the first paint, with fixed black and 50, while
            ' the other three layers were built before it from _Style.
            Helpers.ApplyAlphaMatrix(_Style.SourceImage, _Style.Label.Image, Me.Location, Me.Size, Color.Black, 50)
            g.Dispose()
        End If
    End Sub
#End Region

#Region "Private Method"
    ''' <summary>
    ''' Draws a full-size layer first, then the border, then the caption, so the text sits on top of
    ''' the border. Every state change ends here.
    ''' </summary>
    Private Sub _Repaint()
        Dim g As System.Drawing.Graphics = Graphics.FromImage(Display.Image)
        _PaintNewImage(g)
        _PaintBorderLine(g)
        _PaintLabelStr(g)
        g.Dispose()
        Display.Refresh()
    End Sub
    ''' <summary>
    ''' Called from SetImage and the NormalWidth and NormalColor setters. It needs SourceImage to be
    ''' set, which those callers ensure.
    ''' </summary>
    Private Sub _BuildNormalLayer()
        Helpers.ApplyAlphaMatrix(_Style.SourceImage, _Style.Normal.Image, Me.Location, Me.Size, _Style.Normal.Color, _Style.Normal.Width)
    End Sub
    Private Sub _BuildHighlightLayer()
        Helpers.ApplyAlphaMatrix(_Style.SourceImage, _Style.Highlight.Image, Me.Location, Me.Size, _Style.Highlight.Color, _Style.Highlight.Width)
    End Sub
    Private Sub _BuildShadowLayer()
        Helpers.ApplyAlphaMatrix(_Style.SourceImage, _Style.Shadow.Image, Me.Location, Me.Size, _Style.Shadow.Color, _Style.Shadow.Width)
    End Sub
    ''' <summary>
    ''' A zero or negative width draws nothing. The rectangle is shrunk by the pen width so the
    ''' right and bottom edges stay inside the bitmap: for a 100x30 label with width 1, it is drawn
    ''' at (0,0) with size 99x29, so those edges land on pixels 99 and 29.
    ''' </summary>
    Private Sub _PaintBorderLine(ByRef pict As System.Drawing.Graphics)
        If _Style.Border.Width > 0 Then
            Dim pen As New System.Drawing.Pen(_Style.Border.Color, _Style.Border.Width)
            pict.DrawRectangle(pen, 0, 0, Me.Size.Width - _Style.Border.Width, Me.Size.Height - _Style.Border.Width)
            pen.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' In Visual Basic, comparing Nothing to "" gives True, so a caption that was never set is
    ''' skipped, just like an empty one.
    ''' </summary>
    Private Sub _PaintLabelStr(ByRef pict As System.Drawing.Graphics)
        If Not _Style.Label.Text = "" Then
            Dim _Font As System.Drawing.Font
            If _Style.Label.Bold Then
                _Font = New Font(Me.Font.Name, _Style.Label.FontSize, FontStyle.Bold)
            Else
                _Font = New Font(Me.Font.Name, _Style.Label.FontSize)
            End If
            Dim TextBrush As System.Drawing.SolidBrush
            ' The text box is inset by twice the border width at the top and left. For a 100x30
            ' label with border 1, it is (2,2,98,28), which reaches x=100 on the right.
            Dim TextRect As New System.Drawing.RectangleF(_Style.Border.Width * 2, _Style.Border.Width * 2, Me.Size.Width - _Style.Border.Width * 2, Me.Size.Height - _Style.Border.Width * 2)
            TextBrush = New SolidBrush(_Style.Label.Color)
            pict.DrawString(_Style.Label.Text, _Font, TextBrush, TextRect, _Style.Label.Format)
            _Font.Dispose()
            TextBrush.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' The four branches cover every mix of Enabled, IsHovered and IsToggled, so some layer is
    ''' always drawn. rect is the source region taken from the layer bitmap, starting at its
    ''' top-left corner.
    ''' </summary>
    Private Sub _PaintNewImage(ByRef pict As System.Drawing.Graphics)
        Dim rect As New System.Drawing.Rectangle(0, 0, Me.Size.Width, Me.Size.Height)
        ' IsHovered means the pointer is over the label, not a held button. The order here is the
        ' look priority: disabled, then hover, then toggled, then normal. For example, a toggled
        ' label under the pointer shows the highlight layer.
        If _Style.Enabled = False Then
            '無効
            pict.DrawImage(_Style.Label.Image, 0, 0, rect, System.Drawing.GraphicsUnit.Pixel)
        ElseIf _Style.IsHovered = False AndAlso _Style.IsToggled = True Then
            '押された状態
            pict.DrawImage(_Style.Shadow.Image, 0, 0, rect, System.Drawing.GraphicsUnit.Pixel)
        ElseIf _Style.IsHovered = False AndAlso _Style.IsToggled = False Then
            'デフォルト
            pict.DrawImage(_Style.Normal.Image, 0, 0, rect, System.Drawing.GraphicsUnit.Pixel)
        ElseIf _Style.IsHovered = True Then
            'マウスオーバー
            pict.DrawImage(_Style.Highlight.Image, 0, 0, rect, System.Drawing.GraphicsUnit.Pixel)
        End If
    End Sub

    Private Sub Disp_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Display.MouseLeave
        ' While disabled, mouse events are ignored, so IsHovered keeps whatever value it had when
        ' IsActive was set to False.
        If _Style.Enabled = False Then
            Return
        End If
        ' Clearing the flag lets the next MouseMove treat the pointer as entering again, with
        ' sound and Hovered. The repaint comes before MouseLeft, so handlers see the normal or
        ' shadow look.
        _Style.IsHovered = False
        _Repaint()
        RaiseEvent MouseLeft()
    End Sub
    Private Sub Disp_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Display.MouseMove
        If _Style.Enabled = False Then
            Return
        End If
        ' Runs on every move, not only on entry, so Display takes focus whenever the pointer moves
        ' over it while visible.
        If Display.Visible = True Then Display.Focus()
        ' This runs once per entry. Later moves while IsHovered is True raise no more sound or
        ' Hovered until MouseLeave clears it.
        If _Style.IsHovered = False Then
            _Style.IsHovered = True
            _Repaint()
            If _Style.SoundEnabled Then RaiseEvent SoundRequested("mousemove")
            RaiseEvent Hovered()
        End If
    End Sub
    ''' <summary>
    ''' A release of any button repaints at the end. A middle-button release raises no event and
    ''' changes no state, but it still causes a repaint.
    ''' </summary>
    Private Sub Disp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Display.MouseUp
        If _Style.Enabled = False Then
            Return
        End If

        '押されたままの状態では左クリックで変化させない
        If _Style.ToggleEnabled AndAlso _Style.StickyMode AndAlso _Style.IsToggled AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
            Return
        End If

        If e.Button = Windows.Forms.MouseButtons.Left Then  '左クリック
            If _Style.SoundEnabled Then RaiseEvent SoundRequested("click")
            RaiseEvent LeftClicked()
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then  '右クリック
            If _Style.SoundEnabled Then RaiseEvent SoundRequested("click")
            RaiseEvent RightClicked()
        End If

        'トグル動作
        If _Style.ToggleEnabled AndAlso _Style.StickyMode AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
            _Style.IsToggled = True
        ElseIf _Style.ToggleEnabled AndAlso Not _Style.StickyMode AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
            _Style.IsToggled = Not _Style.IsToggled
        End If

        _Repaint()
    End Sub
    ''' <summary>
    ''' Clicks are acted on in Disp_MouseUp; this handler does nothing.
    ''' </summary>
    Private Sub Disp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Display.Click
    End Sub
#End Region

End Class
