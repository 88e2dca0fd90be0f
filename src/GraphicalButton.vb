''' <summary>
''' Draws a bitmap button into the DisplayBox picture box, over a background copied from the
''' rectangle of a shared source image at the control's own Location, so it lines up with a parent
''' drawn from that image. One of three setup calls fills Ptr to match the mode: BuildFadeFrames for
''' Animated (blended frames played back and forth by AnimationTimer), SetCaption for Highlight (an
''' icon half plus caption text, bordered on MouseEnter) and SetImagePair for PixelMask (normal and
''' hover cells hit-tested by alpha). The mouse handlers branch on Ptr.Mode and call RedrawCaption
''' or RedrawImagePair, each of which builds a new bitmap for DisplayBox.Image. Clicks raise Pressed
''' and MessageRaised, and SoundRequested carries "mousemove" on hover or the stored sound name on a
''' PixelMask click.
''' </summary>
Public Class GraphicalButton


    '全ユーザーコントロールで必要な変数や構造体はここ
#Region "変数"
    Public Event Pressed As PressedHandler
    Public Event Released As ReleasedHandler
    Public Event Triggered As TriggeredHandler
    Public Event SoundRequested As SoundHandler
    ''' <summary>
    ''' MessageRaised passes the caption text, which stays Nothing unless the Text property or
    ''' SetCaption has set it.
    ''' </summary>
    Public Event MessageRaised As MessageHandler

    Public Delegate Sub PressedHandler()
    Public Delegate Sub ReleasedHandler()
    Public Delegate Sub TriggeredHandler()
    Public Delegate Sub SoundHandler(ByVal SoundName As String)
    Public Delegate Sub MessageHandler(ByVal msg As String)

    ''' <summary>
    ''' Nested assignments such as Ptr.Text.FontSize = value change this structure in place only
    ''' because Ptr is a field; through a property they would not compile.
    ''' </summary>
    Private Structure ControlState
        Public Fade As FadeSettings
        Public Frames As AnimationFrames
        Public Text As TextSettings
        Public Images As ButtonImages
        Public Enabled As Boolean
        ''' <summary>
        ''' Background source read by BuildFadeFrames and both redraw methods, which copy its
        ''' rectangle at Me.Location, so it must be set before any of them run.
        ''' </summary>
        Public Source As Image
        ''' <summary>
        ''' Only the sized constructor sets this; the parameterless one leaves 0, which matches no
        ''' DisplayMode member, so only the click events fire.
        ''' </summary>
        Public Mode As DisplayMode
    End Structure

    Private Structure FadeSettings

        Public Canvas As Bitmap
        Public FadeColor As Color
        Public FadeAlpha As Integer  '0 - 100で指定

    End Structure

    Private Structure ButtonImages

        Public NormalImage As Bitmap
        Public HoverImage As Bitmap
        ''' <summary>
        ''' In PixelMask this picks the hover image and gates clicks; in Highlight it only records
        ''' that the hover sound was already requested.
        ''' </summary>
        Public IsHovered As Boolean
        Public SoundName As String
    End Structure

    Private Structure AnimationFrames
        Public Frames() As Bitmap
        Public FrameCount As Integer
        ''' <summary>
        ''' Index of the next frame the timer shows; it starts at 1 because frame 0 is already on
        ''' screen as the resting image.
        ''' </summary>
        Public CurrentFrame As Integer
        Public Forward As Boolean
    End Structure

    Private Structure TextSettings

        Public FontSize As Integer
        Public TextColor As Color
        Public Format As StringFormat
        Public Text As String
        Public Bold As Boolean
        ''' <summary>
        ''' Chooses the lower rather than the upper half of ImageSheet as the icon.
        ''' </summary>
        Public LowerHalfImage As Boolean
        Public IsToggle As Boolean
        ''' <summary>
        ''' Holds two icons stacked vertically; it stays Nothing until SetCaption, and the property
        ''' setters test it because RedrawCaption reads its Width and Height.
        ''' </summary>
        Public ImageSheet As Bitmap
        Public BorderColor As Color
        Public BorderWidth As Integer
        Public AutoSize As Boolean
        ''' <summary>
        ''' Pixels at the left kept for the icon; the caption starts here and the icon is centred
        ''' inside this margin.
        ''' </summary>
        Public TextOffset As Integer

    End Structure

    Public Enum DisplayMode
        Animated = 1
        Highlight = 2
        PixelMask = 3

    End Enum

    Private Ptr As ControlState
#End Region

#Region "プロパティ"
    ''' <summary>
    ''' Returns whatever DisplayBox shows now; each redraw swaps in a new bitmap, so a kept
    ''' reference stops following the display.
    ''' </summary>
    Public ReadOnly Property CurrentBitmap() As Bitmap
        Get
            Return CType(Me.DisplayBox.Image, Bitmap)
        End Get
    End Property

    Public Property FontSize() As Integer
        Get
            Return Ptr.Text.FontSize
        End Get
        Set(ByVal value As Integer)
            ' Width is not re-measured here; AutoSize acts only in the Text setter and SetCaption.
            Ptr.Text.FontSize = value
            ' Redraws only after SetCaption, because the redraw copies Source and draws ImageSheet.
            ' A button set up by SetImagePair or BuildFadeFrames only stores the value.
            If Ptr.Text.ImageSheet IsNot Nothing Then
                RedrawCaption(False)
            End If
        End Set
    End Property

    Public Shadows Property Text() As String
        Get
            Return Ptr.Text.Text
        End Get
        Set(ByVal value As String)
            Ptr.Text.Text = value
            If Ptr.Text.ImageSheet IsNot Nothing Then

                '幅を自動調整
                If Ptr.Text.AutoSize = True Then
                    Dim MeasureGraphics As Graphics = DisplayBox.CreateGraphics
                    Dim ButtonFont As New Font(Me.Font.Name, Ptr.Text.FontSize)
                    Dim SizeValInt As Integer
                    ' The 1000-pixel layout width caps the measured line, so longer text wraps
                    ' instead of widening the control further.
                    Dim SizeVal As SizeF = MeasureGraphics.MeasureString(Ptr.Text.Text, ButtonFont, 1000, Ptr.Text.Format)
                    ' Only the width changes, e.g. offset 14 plus a measured 60.4 rounds to 74;
                    ' SetCaption adds one more pixel.
                    SizeValInt = CInt(Ptr.Text.TextOffset + SizeVal.Width)
                    Dim NewSize As Size = New Size(SizeValInt, Me.Size.Height)
                    ' Resizing comes before RedrawCaption so the new bitmap and text rectangle use
                    ' the new width.
                    Me.Size = NewSize
                    MeasureGraphics.Dispose()
                    ButtonFont.Dispose()
                End If

                RedrawCaption(False)
            End If
        End Set
    End Property

    Public Property LowerHalfImage() As Boolean
        Get
            Return Ptr.Text.LowerHalfImage
        End Get
        Set(ByVal value As Boolean)
            Ptr.Text.LowerHalfImage = value
            If Ptr.Text.ImageSheet IsNot Nothing Then
                RedrawCaption(False)
            End If
        End Set
    End Property

    Public Property Bold() As Boolean
        Get
            Return Ptr.Text.Bold
        End Get
        Set(ByVal value As Boolean)
            Ptr.Text.Bold = value
            If Ptr.Text.ImageSheet IsNot Nothing Then
                RedrawCaption(False)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read only by the Highlight branch of the click handler.
    ''' </summary>
    Public Property IsToggle() As Boolean
        Get
            Return Ptr.Text.IsToggle
        End Get
        Set(ByVal value As Boolean)
            Ptr.Text.IsToggle = value
        End Set
    End Property

    Public Property BorderWidth() As Integer
        Get
            Return Ptr.Text.BorderWidth
        End Get
        Set(ByVal value As Integer)
            ' No redraw here; BorderWidth and BorderColor only show on the next MouseEnter, which
            ' asks RedrawCaption for the frame.
            Ptr.Text.BorderWidth = value
        End Set
    End Property

    Public Property TextOffset() As Integer
        Get
            Return Ptr.Text.TextOffset
        End Get
        Set(ByVal value As Integer)
            Ptr.Text.TextOffset = value
            If Ptr.Text.ImageSheet IsNot Nothing Then
                RedrawCaption(False)
            End If
        End Set
    End Property

    Public Property TextColor() As Color
        Get
            Return Ptr.Text.TextColor
        End Get
        Set(ByVal value As Color)
            Ptr.Text.TextColor = value
            If Ptr.Text.ImageSheet IsNot Nothing Then
                RedrawCaption(False)
            End If
        End Set
    End Property

    Public Property BorderColor() As Color
        Get
            Return Ptr.Text.BorderColor
        End Get
        Set(ByVal value As Color)
            Ptr.Text.BorderColor = value
        End Set
    End Property
#End Region

#Region "サブルーチン"
#Region "初期化時恒久設定記憶"
    ''' <summary>
    ''' Defaults run by both constructors; setters and setup calls later override them, and
    ''' BuildFadeFrames replaces FadeAlpha with its own argument.
    ''' </summary>
    Private Sub SetPermanentValue()
        Ptr.Fade.FadeColor = Color.Black
        Ptr.Fade.FadeAlpha = 50

        Ptr.Text.FontSize = 11
        Ptr.Text.TextColor = Color.White
        Ptr.Text.Format = New StringFormat
        ' Near with Center keeps the caption left-aligned after TextOffset and vertically centred.
        Ptr.Text.Format.Alignment = StringAlignment.Near
        Ptr.Text.Format.LineAlignment = StringAlignment.Center
        Ptr.Text.Bold = False
        Ptr.Text.IsToggle = False
        Ptr.Text.BorderColor = Color.Gold
        Ptr.Text.BorderWidth = 1
        Ptr.Text.AutoSize = True
        Ptr.Text.LowerHalfImage = False
        Ptr.Text.TextOffset = 14

        Ptr.Frames.CurrentFrame = 1
        Ptr.Frames.Forward = True
        Ptr.Images.IsHovered = False
        Ptr.Enabled = True
    End Sub
#End Region
#Region "オーバーロード"
    Sub New()
        InitializeComponent()
        ' As in the sized constructor, the bitmaps take the size the designer gives; no mode is set.
        Me.DisplayBox.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        ' Only the constructors assign this canvas.
        Ptr.Fade.Canvas = New Bitmap(Me.Size.Width, Me.Size.Height)
        SetPermanentValue()
        ' Click is wired here rather than with Handles, so any new constructor must add this
        ' handler or clicks do nothing.
        AddHandler DisplayBox.Click, AddressOf DisplayBox_Click
    End Sub

    Sub New(ByVal ButtonLocation As Point, ByVal ButtonSize As Size, ByVal ButtonMode As DisplayMode)
        InitializeComponent()

        Me.Location = ButtonLocation
        ' Location and Size are set before the bitmaps are made, and Location also decides which
        ' part of Source becomes the background.
        Me.Size = ButtonSize

        Me.DisplayBox.Image = New Bitmap(Me.Size.Width, Me.Size.Height)

        Ptr.Fade.Canvas = New Bitmap(Me.Size.Width, Me.Size.Height)

        Ptr.Mode = ButtonMode

        SetPermanentValue()
        AddHandler DisplayBox.Click, AddressOf DisplayBox_Click
    End Sub

#End Region

    ''' <summary>
    ''' Cuts cell (XIndex, YIndex) from both sheets, e.g. cells of 40x30 with Y 2 and X 3 give the
    ''' source rectangle (120, 60, 40, 30), then composes the result at once via RedrawImagePair.
    ''' </summary>
    Public Sub SetImagePair(ByRef ImageSourceBmpVar As Image, ByRef ImageSourceTransBmpVar As Bitmap, ByRef ImageSourceRevTransBmpVar As Bitmap, _
                                                  ByVal ImageSourceBmpWidth As Integer, ByVal ImageSourceBmpHeight As Integer, _
                                                  ByVal ImageSourceYIndex As Integer, ByVal ImageSourceXIndex As Integer, ByVal ImageSoundName As String)
        Ptr.Source = ImageSourceBmpVar
        Ptr.Images.SoundName = ImageSoundName
        Ptr.Images.NormalImage = New Bitmap(ImageSourceBmpWidth, ImageSourceBmpHeight)
        Dim CaptureImage As Graphics = Graphics.FromImage(Ptr.Images.NormalImage)
        Dim ImageBmp As New Bitmap(ImageSourceTransBmpVar)
        Dim Bmp As New Bitmap(ImageSourceBmpVar)
        ' Draws from a copy of the sheet at the top-left of NormalImage; the copy is disposed
        ' right after.
        CaptureImage.DrawImage(ImageBmp, 0, 0, New Rectangle(ImageSourceXIndex * ImageSourceBmpWidth, ImageSourceYIndex * ImageSourceBmpHeight, ImageSourceBmpWidth, ImageSourceBmpHeight), GraphicsUnit.Pixel)
        CaptureImage.Dispose()
        ImageBmp.Dispose()
        Bmp.Dispose()

        Ptr.Images.HoverImage = New Bitmap(ImageSourceBmpWidth, ImageSourceBmpHeight)
        Dim CaptureImageRev As Graphics = Graphics.FromImage(Ptr.Images.HoverImage)
        Dim ImageRevBmp As New Bitmap(ImageSourceRevTransBmpVar)

        ' The hover cell uses the same rectangle on the second sheet, so both images align pixel
        ' for pixel for the alpha hit test.
        CaptureImageRev.DrawImage(ImageRevBmp, 0, 0, New Rectangle(ImageSourceXIndex * ImageSourceBmpWidth, ImageSourceYIndex * ImageSourceBmpHeight, ImageSourceBmpWidth, ImageSourceBmpHeight), GraphicsUnit.Pixel)
        CaptureImageRev.Dispose()
        ImageRevBmp.Dispose()

        RedrawImagePair()
    End Sub

    ''' <summary>
    ''' Storing IconSheet in ImageSheet makes later property setters redraw; LowerHalf and
    ''' AutoSizeWidth overwrite any earlier values.
    ''' </summary>
    Public Sub SetCaption(ByRef BackgroundSource As Image, ByRef IconSheet As Bitmap, ByVal ButtonTextValue As String, Optional ByVal LowerHalf As Boolean = False, Optional ByVal AutoSizeWidth As Boolean = True)

        Ptr.Source = BackgroundSource
        Ptr.Text.LowerHalfImage = LowerHalf
        Ptr.Text.AutoSize = AutoSizeWidth
        Ptr.Text.Text = ButtonTextValue
        Ptr.Text.ImageSheet = IconSheet

        If Ptr.Text.AutoSize = True Then
            Dim MeasureGraphics As Graphics = DisplayBox.CreateGraphics
            Dim ButtonFont As New Font(Me.Font.Name, Ptr.Text.FontSize)
            Dim SizeValInt As Integer
            Dim SizeVal As SizeF = MeasureGraphics.MeasureString(Ptr.Text.Text, ButtonFont, 1000, Ptr.Text.Format)
            ' For example 14 + 60.4 + 1 = 75.4, which CInt rounds to a width of 75.
            SizeValInt = CInt(Ptr.Text.TextOffset + SizeVal.Width + 1)
            Dim NewSize As Size = New Size(SizeValInt, Me.Size.Height)
            Me.Size = NewSize
            MeasureGraphics.Dispose()
            ButtonFont.Dispose()
        End If

        ' Drawn without a border; the border appears only on MouseEnter.
        RedrawCaption()
    End Sub

    ''' <summary>
    ''' The strip holds FrameCount frames stacked vertically, each the control's size, so frame w
    ''' starts at y = w * Height (height 30, frame 3: rows 90 to 119). Each frame is the background
    ''' cut blended with one strip frame at ImageSourceAlpha percent.
    ''' </summary>
    Public Sub BuildFadeFrames(ByRef ImageSourceBmpVar As Image, ByRef ImageSourceAryBmpVar As Bitmap _
                                                    , ByVal ImageSourceFrameCount As Integer, ByVal ImageSourceAlpha As Integer, _
                                                    Optional ByVal BackGroundMode As Boolean = False)
        Ptr.Source = ImageSourceBmpVar
        Ptr.Fade.FadeAlpha = ImageSourceAlpha
        Ptr.Frames.FrameCount = ImageSourceFrameCount
        Dim TempColorMatrix As New ColorMatrix
        With TempColorMatrix
            .Matrix00 = 1
            .Matrix11 = 1
            .Matrix22 = 1
            ' Matrix33 scales the source alpha, so 50 draws every strip pixel at half its own
            ' alpha over the background.
            .Matrix33 = CSng(ImageSourceAlpha / 100)
            .Matrix44 = 1
        End With
        Dim BmpImgAttr As New ImageAttributes
        BmpImgAttr.SetColorMatrix(TempColorMatrix)

        Dim BgBmp As New Bitmap(Me.Size.Width, Me.Size.Height)
        ' GDI+ scales a bitmap drawn at a point by its DPI, so the background and every frame take
        ' the strip's resolution to keep them at one scale.
        BgBmp.SetResolution(ImageSourceAryBmpVar.HorizontalResolution, ImageSourceAryBmpVar.VerticalResolution)
        Dim ImageSourceBmptmp As New Bitmap(Ptr.Source)
        Dim CaptureBackground As Graphics = Graphics.FromImage(BgBmp)
        Dim BgRectangleRect As New Rectangle(Me.Location, Me.Size)
        ' Copies the part of Source under the control, the same Location-based cut the redraw
        ' methods use.
        CaptureBackground.DrawImage(ImageSourceBmptmp, 0, 0, BgRectangleRect, GraphicsUnit.Pixel)
        CaptureBackground.Dispose()
        ImageSourceBmptmp.Dispose()

        ' Upper bound FrameCount - 1 gives exactly FrameCount elements.
        ReDim Ptr.Frames.Frames(Ptr.Frames.FrameCount - 1)

        Dim FrameRect As New Rectangle(0, 0, Me.Size.Width, Me.Size.Height)
        ' Weight of the background, e.g. alpha 30 gives 0.7 background and 0.3 frame.
        Dim BackgroundRatio As Single = CSng((100 - ImageSourceAlpha) / 100)

        For w As Integer = 0 To Ptr.Frames.FrameCount - 1
            Ptr.Frames.Frames(w) = New Bitmap(Me.Size.Width, Me.Size.Height)
            Ptr.Frames.Frames(w).SetResolution(BgBmp.HorizontalResolution, BgBmp.VerticalResolution)
            If BackGroundMode = False Then
                ' The GDI+ path runs only when BackGroundMode is False on a 64-bit OS and keeps
                ' the strip's own alpha; every other case uses the per-pixel loop below.
                If System.Environment.Is64BitOperatingSystem = True Then
                    Dim frameGraphics As Graphics = Graphics.FromImage(Ptr.Frames.Frames(w))
                    frameGraphics.DrawImage(BgBmp, 0, 0, FrameRect, GraphicsUnit.Pixel)
                    frameGraphics.DrawImage(ImageSourceAryBmpVar, FrameRect, 0, w * Me.Size.Height, Me.Size.Width, Me.Size.Height, GraphicsUnit.Pixel, BmpImgAttr)
                    frameGraphics.Dispose()
                End If
            End If
            If BackGroundMode = True OrElse System.Environment.Is64BitOperatingSystem = False Then
                For i As Integer = 0 To Ptr.Frames.Frames(w).Width - 1
                    For k As Integer = 0 To Ptr.Frames.Frames(w).Height - 1
                        Dim Alpha As Integer
                        Dim RChar As Integer
                        Dim GChar As Integer
                        Dim BChar As Single
                        Alpha = 255
                        ' Per channel, alpha 50 with background R 200 and frame R 100 gives 100 +
                        ' 50 = 150, truncated by Fix; the strip's alpha is ignored and the result
                        ' is forced opaque. The strip must be at least the control's width and
                        ' FrameCount heights tall, or GetPixel throws.
                        RChar = CInt(Fix(BgBmp.GetPixel(i, k).R * BackgroundRatio + ImageSourceAryBmpVar.GetPixel(i, Me.Size.Height * w + k).R * (1 - BackgroundRatio)))
                        GChar = CInt(Fix(BgBmp.GetPixel(i, k).G * BackgroundRatio + ImageSourceAryBmpVar.GetPixel(i, Me.Size.Height * w + k).G * (1 - BackgroundRatio)))
                        BChar = BgBmp.GetPixel(i, k).B * BackgroundRatio
                        Dim TransRGB As Color = Color.FromArgb(Alpha, RChar, GChar, CInt(Fix(BChar + ImageSourceAryBmpVar.GetPixel(i, Me.Size.Height * w + k).B * (1 - BackgroundRatio))))
                        Ptr.Frames.Frames(w).SetPixel(i, k, TransRGB)
                    Next
                Next
            End If

        Next

        ' Frame 0 is the resting image; Refresh paints it immediately.
        DisplayBox.Image = Ptr.Frames.Frames(0)
        DisplayBox.Refresh()
        BgBmp.Dispose()
    End Sub

#End Region

#Region "自己宣告関数"
    ''' <summary>
    ''' Builds a new bitmap each call: the background cut first, then NormalImage or HoverImage at
    ''' the top-left at its own size, chosen by IsHovered.
    ''' </summary>
    Private Sub RedrawImagePair()
        Dim Bmp As New Bitmap(Ptr.Source)
        '背景変換
        Dim BmpBackCaptured As Bitmap = New Bitmap(Me.Size.Width, Me.Size.Height)

        Dim DrawImage As Graphics = System.Drawing.Graphics.FromImage(BmpBackCaptured)

        ' The background follows Me.Location at the time of the call, so a moved control shows the
        ' new area only after the next redraw.
        DrawImage.DrawImage(Bmp, 0, 0, New Rectangle(Me.Location.X, Me.Location.Y, Me.Size.Width, Me.Size.Height), GraphicsUnit.Pixel)

        If Ptr.Images.IsHovered = False Then
            DrawImage.DrawImage(Ptr.Images.NormalImage, 0, 0, New Rectangle(0, 0, Ptr.Images.NormalImage.Width, Ptr.Images.NormalImage.Height), GraphicsUnit.Pixel)

        Else
            DrawImage.DrawImage(Ptr.Images.HoverImage, 0, 0, New Rectangle(0, 0, Ptr.Images.HoverImage.Width, Ptr.Images.HoverImage.Height), GraphicsUnit.Pixel)
        End If
        DrawImage.Dispose()
        Bmp.Dispose()
        DisplayBox.Image = BmpBackCaptured
    End Sub

    ''' <summary>
    ''' Needs both Source and ImageSheet set; only MouseEnter passes True to add the border.
    ''' </summary>
    Private Sub RedrawCaption(Optional ByVal ButtonDrawFrame As Boolean = False)
        Dim Bmp As New Bitmap(Ptr.Source)
        '背景変換
        Dim ButtonBmpBackCaptured As Bitmap = New Bitmap(Me.Size.Width, Me.Size.Height)

        Dim ButtonDrawImage As Graphics = System.Drawing.Graphics.FromImage(ButtonBmpBackCaptured)

        ButtonDrawImage.DrawImage(Bmp, 0, 0, New Rectangle(Me.Location.X, Me.Location.Y, Me.Size.Width, Me.Size.Height), GraphicsUnit.Pixel)

        Dim ButtonStyle As Font
        If Ptr.Text.Bold = False Then
            ButtonStyle = New Font(Me.Font.Name, Ptr.Text.FontSize)
        Else
            ButtonStyle = New Font(Me.Font.Name, Ptr.Text.FontSize, FontStyle.Bold)
        End If

        '文字･アイコンの座標を計算しておく
        Dim StringLeft, StringTop As Integer
        ' Centres the icon in the left margin, e.g. offset 14, sheet 10x20 and height 24 give left
        ' 2 and top (24 - 10) \ 2 = 7; negatives clamp to 0.
        StringLeft = (Ptr.Text.TextOffset - Ptr.Text.ImageSheet.Width) \ 2
        StringTop = (Me.Size.Height - (Ptr.Text.ImageSheet.Height \ 2)) \ 2
        If StringLeft < 0 Then
            StringLeft = 0
        End If
        If StringTop < 0 Then
            StringTop = 0
        End If
        Dim ButtonFontColorSolid As New System.Drawing.SolidBrush(Ptr.Text.TextColor)
        ' Text fills the area from TextOffset to the right edge across the full height, aligned by
        ' Format.
        Dim ButtonStringRect As New RectangleF(Ptr.Text.TextOffset, 0, Me.Size.Width - Ptr.Text.TextOffset, Me.Size.Height)

        If Ptr.Text.LowerHalfImage = False Then
            ButtonDrawImage.DrawImage(Ptr.Text.ImageSheet, StringLeft, StringTop, New Rectangle(0, 0, Ptr.Text.ImageSheet.Width, Ptr.Text.ImageSheet.Height \ 2), GraphicsUnit.Pixel)
        Else
            ButtonDrawImage.DrawImage(Ptr.Text.ImageSheet, StringLeft, StringTop, New Rectangle(0, Ptr.Text.ImageSheet.Height \ 2, Ptr.Text.ImageSheet.Width, Ptr.Text.ImageSheet.Height \ 2), GraphicsUnit.Pixel)
        End If
        ButtonDrawImage.DrawString(Ptr.Text.Text, ButtonStyle, ButtonFontColorSolid, ButtonStringRect, Ptr.Text.Format)

        If ButtonDrawFrame = True Then
            Dim ButtonFramePen As New Pen(Ptr.Text.BorderColor, Ptr.Text.BorderWidth)
            ' Shrinking by BorderWidth keeps the pen inside the bitmap, e.g. width 100 and pen 1
            ' give a 99-wide rectangle covering columns 0 to 99.
            ButtonDrawImage.DrawRectangle(ButtonFramePen, 0, 0, Me.Size.Width - Ptr.Text.BorderWidth, Me.Size.Height - Ptr.Text.BorderWidth)
            ButtonFramePen.Dispose()
        End If

        DisplayBox.Image = ButtonBmpBackCaptured

        ButtonFontColorSolid.Dispose()
        ButtonDrawImage.Dispose()
        ButtonStyle.Dispose()
        Bmp.Dispose()
    End Sub
#End Region

#Region "ハンドラ"
    ''' <summary>
    ''' A check button marks itself, or flips when IsToggle, before Pressed is raised. A menu button
    ''' reacts only while the pointer is over its shape.
    ''' </summary>
    Private Sub DisplayBox_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Ptr.Enabled is set to True by SetPermanentValue.
        If Ptr.Enabled = False Then
            Exit Sub
        End If
        If Ptr.Mode = DisplayMode.Highlight Then
            ' Going through the LowerHalfImage property redraws the icon at once, without the
            ' border; without IsToggle the lower half stays after the first click.
            If Ptr.Text.IsToggle Then LowerHalfImage = Not LowerHalfImage Else LowerHalfImage = True
        ElseIf Ptr.Mode = DisplayMode.PixelMask Then
            ' A click on a transparent part of a PixelMask button raises nothing.
            If Ptr.Images.IsHovered = False Then Exit Sub
            RaiseEvent SoundRequested(Ptr.Images.SoundName)
        End If
        ' Animated and Highlight buttons always reach here; PixelMask only while hovered.
        RaiseEvent Pressed()
        RaiseEvent MessageRaised(Ptr.Text.Text)
    End Sub

    Private Sub DisplayBox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayBox.MouseEnter
        If Ptr.Enabled = False Then
            Exit Sub
        End If
        ' Only Highlight reacts to entry; the other modes start on MouseMove.
        If Ptr.Mode = DisplayMode.Highlight Then
            RedrawCaption(True)
        End If
    End Sub

    Private Sub DisplayBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayBox.MouseLeave
        If Ptr.Enabled = False Then
            Exit Sub
        End If
        If Ptr.Mode = DisplayMode.Animated Then
            AnimationTimer.Enabled = False
            ' Resetting to 1 and forward lets the next hover replay from the start, with frame 0
            ' back on screen.
            Ptr.Frames.CurrentFrame = 1
            Ptr.Frames.Forward = True
            DisplayBox.Image = Ptr.Frames.Frames(0)

        ElseIf Ptr.Mode = DisplayMode.PixelMask Then
            ' IsHovered must be cleared before RedrawImagePair, since it picks the image to draw.
            Ptr.Images.IsHovered = False
            RedrawImagePair()
        ElseIf Ptr.Mode = DisplayMode.Highlight Then
            RedrawCaption()
            ' Clearing the flag lets the next move request the hover sound again.
            Ptr.Images.IsHovered = False
        End If
    End Sub

    Private Sub DisplayBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DisplayBox.MouseMove
        If Ptr.Enabled = False Then
            Exit Sub
        End If
        If Ptr.Mode = DisplayMode.Animated Then
            ' Enabling on every move is harmless; only MouseLeave stops the timer.
            AnimationTimer.Enabled = True
        ElseIf Ptr.Mode = DisplayMode.PixelMask Then
            ' Hit testing uses the alpha of the image under the pointer. Entry needs a visible
            ' pixel of the normal image, and exit needs a transparent pixel of the hover image.
            ' GetPixel throws outside a bitmap, so both images must cover the control, and a drag
            ' that carries the pointer past the edge is not tested.
            If e.X < 0 OrElse e.Y < 0 OrElse e.X >= Ptr.Images.NormalImage.Width OrElse e.Y >= Ptr.Images.NormalImage.Height Then Exit Sub
            If Ptr.Images.IsHovered = False Then
                Dim structPixel As Color = Ptr.Images.NormalImage.GetPixel(e.X, e.Y)
                If structPixel.A > 0 AndAlso Ptr.Images.IsHovered = False Then
                    Ptr.Images.IsHovered = True
                    ' Requested once per entry onto a visible pixel, because IsHovered stays True
                    ' until a transparent pixel or MouseLeave.
                    RaiseEvent SoundRequested("mousemove")
                    RedrawImagePair()
                End If
            Else
                Dim structPixel As Color = Ptr.Images.HoverImage.GetPixel(e.X, e.Y)
                If structPixel.A = 0 AndAlso Ptr.Images.IsHovered = True Then
                    Ptr.Images.IsHovered = False
                    RedrawImagePair()
                End If
            End If
        ElseIf Ptr.Mode = DisplayMode.Highlight Then
            ' The sound is requested on the first move after each leave, not on entry.
            If Ptr.Images.IsHovered = False Then
                RaiseEvent SoundRequested("mousemove")
                Ptr.Images.IsHovered = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows CurrentFrame and then steps it back and forth; with FrameCount 4 the sequence is 1, 2,
    ''' 3, 2, 1, 2, 3, so frame 0 appears only at rest.
    ''' </summary>
    Private Sub AnimationTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles AnimationTimer.Tick
        If Ptr.Mode = DisplayMode.Animated Then
            DisplayBox.Image = Ptr.Frames.Frames(Ptr.Frames.CurrentFrame)
            If Ptr.Frames.Forward = False Then
                Ptr.Frames.CurrentFrame -= 1
                If Ptr.Frames.CurrentFrame = 0 Then
                    Ptr.Frames.CurrentFrame = 2
                    Ptr.Frames.Forward = Not (Ptr.Frames.Forward)
                End If
            Else
                Ptr.Frames.CurrentFrame += 1
                If Ptr.Frames.CurrentFrame >= Ptr.Frames.FrameCount Then
                    ' Stepping past the last frame bounces back to FrameCount - 2, so the last
                    ' frame is not shown twice in a row.
                    Ptr.Frames.CurrentFrame = Ptr.Frames.FrameCount - 2
                    Ptr.Frames.Forward = Not (Ptr.Frames.Forward)
                End If
            End If
        End If
    End Sub
#End Region

End Class
