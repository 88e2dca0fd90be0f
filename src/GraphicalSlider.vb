''' <summary>
''' A horizontal slider control that paints itself into the Display bitmap in layers: a prepared
''' background, a frame, a draggable bar, optional left and right step arrows, and a hover outline.
''' Every member reads and writes the single ucControlData structure. csPaint must run once before
''' anything is drawn: it stores the caller's image, builds the background and computes the track
''' geometry, and the value setters repaint only after that. The mouse handlers set Track.State from
''' the pointer position; MouseDown then grabs the bar, jumps toward the pointer or starts
''' RepeatTimer, whose Tick steps the value. Every value change is converted to a pixel position and
''' goes through the ValueChanging event, whose handler can veto it; ChangeCompleted is raised when
''' the pointer leaves.
''' </summary>
Public Class GraphicalSlider

    ' 構造体
#Region "構造体の設定"

#Region "背景"
    ''' <summary>
    ''' Background.Picture is the layer that every repaint copies first, so the frame, bar and
    ''' arrows are always drawn over it; Tint and Opacity are read only when csBuildBackground runs.
    ''' </summary>
    Private Structure BackgroundStyle
        Public Picture As Bitmap         '使用するバーの元画像
        Public Tint As Color             '背景を塗りつぶす時の色
        Public Opacity As Integer
    End Structure
#End Region

#Region "スライダーの値"
    ''' <summary>
    ''' Value is kept between Minimum and Maximum by the setters and by the clamps in
    ''' ResizeRepaintBar and DragThumbTo.
    ''' </summary>
    Private Structure RangeData
        Public Value As Integer          '現在指し示している値
        Public Minimum As Integer        '値の最小値
        Public Maximum As Integer        '値の最大値
        ''' <summary>
        ''' The last value that was accepted and drawn. ValueChanging is raised only when Value
        ''' differs from it, and a vetoed change restores Value from it.
        ''' </summary>
        Public PreviousValue As Integer  '1つ前の値
        Public LargeChange As Integer    '大変化の値
        Public SmallChange As Integer    '小変化(ホイールの一目盛り)の値
    End Structure
#End Region

#Region "枠"
    ''' <summary>
    ''' A Width of 0 suppresses the frame entirely, and the width is also subtracted from the track
    ''' edges and the bar height.
    ''' </summary>
    Private Structure BorderSettings
        Public BorderColor As Color '枠を描画する時の色
        Public Width As Integer     '枠の幅
    End Structure
#End Region

#Region "左右のつまみ"
    ''' <summary>
    ''' ThumbWidth here is the width of each arrow zone at the two ends, not the width of the
    ''' draggable bar, which is TrackData.ThumbSize.
    ''' </summary>
    Private Structure ThumbStyle
        Public ThumbBitmap As Bitmap '画像は横幅の半分ずつが左右に描画される
        Public ThumbWidth As Integer '幅
    End Structure
#End Region


#Region "ドラッグバー"
    ''' <summary>
    ''' All pixel fields are X coordinates in Display's client area; they are recomputed only in
    ''' csSetDragBarPosition.
    ''' </summary>
    Private Structure TrackData
        Public TrackImage As Bitmap                   '使用する画像
        ''' <summary>
        ''' The left X of the bar at the minimum value: just inside the left border, plus the arrow
        ''' zone when arrows are shown.
        ''' </summary>
        Public TrackStart As Integer                  '描画開始位置座標
        ''' <summary>
        ''' The left X of the bar at the maximum value, so the bar's right edge stops at TrackEnd +
        ''' ThumbSize.
        ''' </summary>
        Public TrackEnd As Integer                    '描画終了位置座標
        Public ThumbSize As Integer                   '幅
        Public ThumbPosition As Integer               '現在の描画位置
        Public DragOffset As Integer                  'クリックされた位置との差
        ''' <summary>
        ''' The pixel span divided among (Maximum - Minimum + 1) value steps when converting between
        ''' value and position.
        ''' </summary>
        Public TrackLength As Integer                 '描画される長さ
        Public State As TrackState                    '現在のバーの状態
    End Structure
#End Region


#Region "コントロールの外見、内部で保持している値"
    ''' <summary>
    ''' IsThumbGrabbed tracks an actual drag of the bar, while Track.State only describes where the
    ''' pointer is.
    ''' </summary>
    Private Structure SliderData

        Public Background As BackgroundStyle
        Public Border As BorderSettings
        Public Range As RangeData
        Public ThumbStyle As ThumbStyle
        Public Track As TrackData

        Public BackgroundImage As Image    '描画に使用する背景用のImage
        Public IsInteractive As Boolean    'コントロールの有効と無効
        Public ShowThumbs As Boolean       '左右のつまみの表示と非表示
        ''' <summary>
        ''' Set by a MouseDown on the bar, and cleared by Click and by MouseLeave, not by MouseUp.
        ''' </summary>
        Public IsThumbGrabbed As Boolean   '現在ドラッグ中の場合には値がTrue
        Public IsMouseInside As Boolean
    End Structure

#End Region

#End Region


    'イベント
#Region "ValueChanging,ChangeCompletedイベント"
    ''' <summary>
    ''' The handler receives the proposed value and a flag, both by reference; setting ValueFLG to
    ''' False cancels the change, restoring the previous value and skipping the redraw.
    ''' </summary>
    Public Delegate Sub ValueChangingHandler(ByRef Value As Integer, ByRef ValueFLG As Boolean)
    Public Delegate Sub ChangeCompletedHandler()

    ''' <summary>
    ''' Raised from ResizeRepaintBar and DragThumbTo, and only when the value differs from the last
    ''' accepted one.
    ''' </summary>
    Public Event ValueChanging As ValueChangingHandler         '値が変わる時に発生
    Public Event ChangeCompleted As ChangeCompletedHandler     '値が確定した時に発生
#End Region

    ' 列挙子
#Region "TrackState"
    ''' <summary>
    ''' Dragging means the pointer is over the track between the arrow zones, or anywhere when
    ''' arrows are hidden, whether or not a button is held.
    ''' </summary>
    Private Enum TrackState
        Idle = 1 '選択範囲外
        HoverLeft = 2 '左のつまみの上
        HoverRight = 3 '右のつまみの上
        Dragging = 4 'ドラッグバー
        Reserved = 5
    End Enum
#End Region


    ' コントロールの外見、内部で保持している値
#Region "ucControlData"
    ''' <summary>
    ''' A structure held as a field, so every member changes its nested fields in place.
    ''' </summary>
    Private ucControlData As SliderData

#End Region


    ' VisualStudioの「プロパティウィンドウ」に表示する値
#Region "プロパティ"

#Region "Bitmap CurrentImage"
    ''' <summary>
    ''' Returns the same bitmap object that later repaints draw into, cast from Display.Image.
    ''' </summary>
    Public ReadOnly Property CurrentImage() As Bitmap
        Get
            'プロパティで描画されている状態のImageオブジェクトを宣言された変数に返す
            Dim bmp As Bitmap = CType(Me.Display.Image, Bitmap)
            Return bmp
        End Get
    End Property
#End Region

#Region "Integer Value"
    ''' <summary>
    ''' Clamping happens before the repaint. If csPaint has not run yet, the value is stored
    ''' silently with no event or redraw.
    ''' </summary>
    Public Property Value() As Integer
        Set(ByVal value As Integer)
            '値をプロパティに書かれた値にし、
            ucControlData.Range.Value = value

            '値が範囲外の場合にそれを修正
            If ucControlData.Range.Maximum < ucControlData.Range.Value Then
                ucControlData.Range.Value = ucControlData.Range.Maximum
            ElseIf ucControlData.Range.Minimum > ucControlData.Range.Value Then
                ucControlData.Range.Value = ucControlData.Range.Minimum
            End If

            '表示用のbmp画像が更新されている場合
            'PictureBoxを再描画
            If Not ucControlData.BackgroundImage Is Nothing Then
                ' ResizeRepaintBar raises ValueChanging if the clamped value differs from the last
                ' drawn one, and may roll it back.
                Call ResizeRepaintBar()
                Me.Display.Refresh()
            End If
        End Set
        Get
            '現在の値を返す
            Return ucControlData.Range.Value
        End Get
    End Property
#End Region


#Region "Integer MinimumValue"
    ''' <summary>
    ''' A minimum above the current maximum is pulled to one below it; for example, setting 150 with
    ''' maximum 100 stores 99.
    ''' </summary>
    Public Property MinimumValue() As Integer
        Set(ByVal value As Integer)
            '最小値をプロパティに書かれた値にし、
            ucControlData.Range.Minimum = value

            ' The comparison is strict, so a minimum equal to the maximum is kept and the range
            ' then has one value.
            If ucControlData.Range.Maximum < ucControlData.Range.Minimum Then
                ucControlData.Range.Minimum = ucControlData.Range.Maximum - 1
            End If

            '今までの値が最小値より小さい場合にそれを修正
            If ucControlData.Range.Minimum > ucControlData.Range.Value Then
                ucControlData.Range.Value = ucControlData.Range.Minimum
            End If

            '表示用のbmp画像が更新されている場合
            'PictureBoxを再描画
            If Not ucControlData.BackgroundImage Is Nothing Then
                Call ResizeRepaintBar()
                Me.Display.Refresh()
            End If
        End Set
        Get
            '最小値の値を返す
            Return ucControlData.Range.Minimum

        End Get
    End Property
#End Region

#Region "Integer MaximumValue"
    ''' <summary>
    ''' A maximum below the current minimum is pushed to one above it; for example, setting 5 with
    ''' minimum 10 stores 11.
    ''' </summary>
    Public Property MaximumValue() As Integer
        Set(ByVal value As Integer)
            '最大値をプロパティに書かれた値にし、
            ucControlData.Range.Maximum = value

            If ucControlData.Range.Maximum < ucControlData.Range.Minimum Then
                ucControlData.Range.Maximum = ucControlData.Range.Minimum + 1
            End If

            '今までの値が最大値より大きい場合にそれを修正
            If ucControlData.Range.Value > ucControlData.Range.Maximum Then
                ucControlData.Range.Value = ucControlData.Range.Maximum
            End If

            '表示用のbmp画像が更新されている場合
            'PictureBoxを再描画
            If Not ucControlData.BackgroundImage Is Nothing Then
                Call ResizeRepaintBar()
                Me.Display.Refresh()
            End If
        End Set
        Get
            '最大値の値を返す
            Return ucControlData.Range.Maximum
        End Get
    End Property
#End Region

#Region "Integer SmallChange"
    ''' <summary>
    ''' The step used by the mouse wheel and by each RepeatTimer tick while the pointer is over an
    ''' arrow.
    ''' </summary>
    Public Property SmallChange() As Integer
        Set(ByVal value As Integer)
            ucControlData.Range.SmallChange = value
        End Set
        Get
            Return ucControlData.Range.SmallChange
        End Get
    End Property
#End Region

#Region "Integer LargeChange"
    ''' <summary>
    ''' The most one JumpToValue call moves the value toward the pointer when the track beside the
    ''' bar is pressed.
    ''' </summary>
    Public Property LargeChange() As Integer
        Set(ByVal value As Integer)
            ucControlData.Range.LargeChange = value
        End Set
        Get
            Return ucControlData.Range.LargeChange
        End Get
    End Property
#End Region

#Region "Integer ThumbImageWidth"
    ''' <summary>
    ''' The arrow zone width; PaintArrows uses it at once, but TrackStart and TrackEnd pick it up
    ''' only at the next csPaint.
    ''' </summary>
    Public Property ThumbImageWidth() As Integer
        Set(ByVal value As Integer)
            ucControlData.ThumbStyle.ThumbWidth = value
        End Set
        Get
            Return ucControlData.ThumbStyle.ThumbWidth
        End Get
    End Property
#End Region

#Region "Integer BorderWidth"
    ''' <summary>
    ''' The track geometry from csSetDragBarPosition uses this width only after the next csPaint,
    ''' while the frame and bar drawing read it directly.
    ''' </summary>
    Public Property BorderWidth() As Integer
        Set(ByVal value As Integer)
            ucControlData.Border.Width = value
        End Set
        Get
            Return ucControlData.Border.Width
        End Get
    End Property
#End Region

#Region "Color BorderColor"
    Public Property BorderColor() As Color
        Set(ByVal value As Color)
            ucControlData.Border.BorderColor = value
        End Set
        Get
            Return ucControlData.Border.BorderColor
        End Get
    End Property
#End Region

#Region "Color BackgroundColor"
    ''' <summary>
    ''' Passed to Helpers.ApplyAlphaMatrix only inside csPaint, so a change shows after csPaint is
    ''' called again.
    ''' </summary>
    Public Property BackgroundColor() As Color
        Set(ByVal value As Color)
            ucControlData.Background.Tint = value
        End Set
        Get
            Return ucControlData.Background.Tint
        End Get
    End Property
#End Region

#Region "Integer BackgroundOpacity"
    ''' <summary>
    ''' Read, like BackgroundColor, only when csPaint rebuilds the background.
    ''' </summary>
    Public Property BackgroundOpacity() As Integer
        Set(ByVal value As Integer)
            ucControlData.Background.Opacity = value
        End Set
        Get
            Return ucControlData.Background.Opacity
        End Get
    End Property
#End Region

#Region "Integer ThumbWidth"
    ''' <summary>
    ''' The width of the draggable bar and of its hit area in MouseDown; TrackEnd and TrackLength
    ''' use it only after the next csPaint.
    ''' </summary>
    Public Property ThumbWidth() As Integer
        Set(ByVal value As Integer)
            ucControlData.Track.ThumbSize = value
        End Set
        Get
            Return ucControlData.Track.ThumbSize
        End Get
    End Property
#End Region

#Region "Boolean IsInteractive"
    ''' <summary>
    ''' Checked by Click, MouseDown, MouseMove and MouseUp. The wheel and timer handlers do not
    ''' check it, but the wheel depends on IsMouseInside, which MouseMove sets only while
    ''' interactive.
    ''' </summary>
    Public Property IsInteractive() As Boolean
        Set(ByVal value As Boolean)
            ucControlData.IsInteractive = value
        End Set
        Get
            Return ucControlData.IsInteractive
        End Get
    End Property
#End Region

#Region "Boolean ShowThumbs"
    ''' <summary>
    ''' The MouseMove hover zones and PaintArrows read this directly, while TrackStart shifts only
    ''' at the next csPaint.
    ''' </summary>
    Public Property ShowThumbs() As Boolean
        Set(ByVal value As Boolean)
            ucControlData.ShowThumbs = value
        End Set
        Get
            Return ucControlData.ShowThumbs
        End Get
    End Property
#End Region


#End Region

    ' コンストラクタ
#Region "コンストラクタ"

    '初期化
    Private Sub ucGraphicalSliderInit()
        'ucControlData内のスライダーの値をデフォルト設定
        ucControlData.Range.Maximum = 100
        ' Value and PreviousValue both start at 0, so the first repaint raises no ValueChanging
        ' unless the value was moved first.
        ucControlData.Range.Minimum = 0
        ucControlData.Range.Value = 0
        ucControlData.Range.PreviousValue = 0
        ucControlData.Range.LargeChange = 10
        ucControlData.Range.SmallChange = 1

        '枠のデフォルト設定
        ucControlData.Border.BorderColor = Color.Gold
        ucControlData.Border.Width = 1

        'ucControlData内の背景の値をデフォルト設定
        ucControlData.Background.Tint = Color.Black
        ucControlData.Background.Opacity = 50

        'つまみとドラッグバーのデフォルト設定
        ucControlData.ThumbStyle.ThumbWidth = 20
        ucControlData.Track.ThumbSize = 20

        'ucControlData内の機能制御のデフォルト設定
        ucControlData.IsInteractive = True
        ucControlData.ShowThumbs = True
    End Sub

    'デフォルトコンストラクタ
    Public Sub New()
        ' The same bitmaps and defaults as the sized constructor, at the size the designer gives,
        ' so csPaint can draw and the pointer handlers take input.
        MyBase.New()
        InitializeComponent()
        ' Both bitmaps take the control's size at this moment; every repaint draws a rectangle of
        ' the current Size into them.
        Me.Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        ucControlData.Background.Picture = New Bitmap(Me.Size.Width, Me.Size.Height)
        Call ucGraphicalSliderInit()
    End Sub

    'コンストラクタ
    Public Sub New(ByVal location As Point, ByVal size As Size)
        ' Location and Size are applied before the bitmaps are created, so the bitmaps match the
        ' requested size.
        MyBase.New()
        InitializeComponent()
        Me.Location = location
        Me.Size = size
        ' Display.Image is the surface that every Paint method draws into; Refresh then shows it.
        Me.Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)

        ucControlData.Background.Picture = New Bitmap(Me.Size.Width, Me.Size.Height)

        'このコントロール内の値を初期設定
        Call ucGraphicalSliderInit()
    End Sub

#End Region

    ' パブリックメソッド
#Region "csPaint"

    ''' <summary>
    ''' The order matters: the background layer and the track geometry must exist before
    ''' ResizeRepaintBar turns the value into a pixel position and draws.
    ''' </summary>
    Public Sub csPaint(ByRef csimg As Image)
        ucControlData.BackgroundImage = csimg
        csBuildBackground()
        csSetDragBarPosition()
        ResizeRepaintBar()
        Me.Display.Refresh()
    End Sub

    ''' <summary>
    ''' InitialValue is stored unclamped; ResizeRepaintBar clamps it into range before it is drawn.
    ''' </summary>
    Public Sub csPaint(ByRef csimg As Image, ByVal InitialValue As Integer)
        ucControlData.Range.Value = InitialValue
        ucControlData.BackgroundImage = csimg
        csBuildBackground()
        csSetDragBarPosition()
        ResizeRepaintBar()
        Me.Display.Refresh()
    End Sub

    ''' <summary>
    ''' Only stores the reference; it is drawn by PaintDragBar on the next repaint.
    ''' </summary>
    Public Sub SetTrackImage(ByRef csimg As Bitmap)
        ucControlData.Track.TrackImage = csimg
    End Sub
#End Region

    ' イベント
#Region "リサイズイベント"

    ''' <summary>
    ''' Background.Picture is passed as the target together with the caller's image, the control's
    ''' Location and Size, and the tint and opacity settings.
    ''' </summary>
    Private Sub csBuildBackground()
        Helpers.ApplyAlphaMatrix(ucControlData.BackgroundImage, ucControlData.Background.Picture, Me.Location, Me.Size, ucControlData.Background.Tint, ucControlData.Background.Opacity)
    End Sub

    'ドラッグバーの大きさなどの情報を正す
    Private Sub csSetDragBarPosition()
        ' With Border.Width 1 and ThumbWidth 20, TrackStart is 21 when arrows are shown and 1 when
        ' they are hidden.
        If ucControlData.ShowThumbs = True Then
            ucControlData.Track.TrackStart = ucControlData.ThumbStyle.ThumbWidth + ucControlData.Border.Width
        Else
            ucControlData.Track.TrackStart = ucControlData.Border.Width
        End If
        ' With Width 200, TrackStart 21, ThumbSize 20 and Border.Width 1, TrackEnd = 200 - 21 - 20
        ' - 1 = 158.
        ucControlData.Track.TrackEnd = Me.Size.Width - ucControlData.Track.TrackStart - ucControlData.Track.ThumbSize - ucControlData.Border.Width
        ' With the same numbers, TrackLength = 200 - 42 - 20 = 138, which is 1.366 pixels per step
        ' for a 0..100 range (101 steps).
        ucControlData.Track.TrackLength = Me.Size.Width - ucControlData.Track.TrackStart * 2 - ucControlData.Track.ThumbSize
        ucControlData.Track.ThumbPosition = ucControlData.Track.TrackStart

    End Sub

#End Region


#Region " 描画 "
    Private Sub DragThumbTo(ByVal DragBarStatusSetPosition As Integer)
        Dim ValueFLG As Boolean = True '値が変更可能であるかどうか
        ' Subtracting DragOffset keeps the grabbed point under the pointer. With the bar grabbed 6
        ' px in and the pointer at 105, the offset from the track start is 105 - 21 - 6 = 78.
        DragBarStatusSetPosition = DragBarStatusSetPosition - ucControlData.Track.TrackStart - ucControlData.Track.DragOffset
        ' Fix truncates toward zero. Continuing the example, 78 / (138 / 101) is about 57.09,
        ' which gives 57 before Minimum is added.
        ucControlData.Range.Value = Fix(DragBarStatusSetPosition / (ucControlData.Track.TrackLength / (ucControlData.Range.Maximum - ucControlData.Range.Minimum + 1)))
        ucControlData.Range.Value += ucControlData.Range.Minimum
        ' Restores an absolute X, which equals e.X minus DragOffset, so the bar follows the
        ' pointer pixel by pixel rather than snapping to value steps.
        DragBarStatusSetPosition = DragBarStatusSetPosition + ucControlData.Track.TrackStart

        '値を範囲内に収める
        If ucControlData.Range.Value < ucControlData.Range.Minimum Then
            ucControlData.Range.Value = ucControlData.Range.Minimum
        End If

        If ucControlData.Range.Value > ucControlData.Range.Maximum Then
            ucControlData.Range.Value = ucControlData.Range.Maximum
        End If

        ' A move that stays within one value step leaves the bar where it was drawn last, because
        ' nothing below this check runs.
        If ucControlData.Range.PreviousValue <> ucControlData.Range.Value Then
            RaiseEvent ValueChanging(ucControlData.Range.Value, ValueFLG)
            If ValueFLG = False Then
                ' A vetoed change keeps the old value and the old drawing, and PreviousValue is
                ' not touched.
                ucControlData.Range.Value = ucControlData.Range.PreviousValue
                Exit Sub
            End If

            ' At either end of the range the bar is pinned to TrackStart or TrackEnd, even if the
            ' pointer has moved past them.
            If ucControlData.Range.Value <= ucControlData.Range.Minimum Then
                DragBarStatusSetPosition = ucControlData.Track.TrackStart
            ElseIf ucControlData.Range.Value >= ucControlData.Range.Maximum Then
                DragBarStatusSetPosition = ucControlData.Track.TrackEnd
            End If
            ' Recorded so that the MouseDown hit test matches what is now on screen.
            ucControlData.Track.ThumbPosition = DragBarStatusSetPosition
            Dim g As Graphics
            ' Draws straight into Display.Image; the caller (MouseMove) calls Refresh to show it.
            ' No hover outline is drawn on this path.
            g = Graphics.FromImage(Me.Display.Image)
            Dim r As New Rectangle(0, 0, Me.Size.Width, Me.Size.Height)
            g.DrawImage(ucControlData.Background.Picture, 0, 0, r, GraphicsUnit.Pixel)
            Call PaintFrameSet(g)
            Call PaintDragBar(g, DragBarStatusSetPosition)
            Call PaintArrows(g)
            g.Dispose()

            ucControlData.Range.PreviousValue = ucControlData.Range.Value
        End If
    End Sub

    ''' <summary>
    ''' Moves the value one LargeChange toward target, stopping on target, then repaints.
    ''' </summary>
    Private Sub JumpToValue(ByVal target As Integer)
        ' If target equals the current value, the Else branch gives Max(target, value -
        ' LargeChange) = target, so nothing moves. Example: value 10, target 57, LargeChange 10
        ' gives 20.
        If target > ucControlData.Range.Value Then
            ucControlData.Range.Value = Math.Min(target, ucControlData.Range.Value + ucControlData.Range.LargeChange)
        Else
            ucControlData.Range.Value = Math.Max(target, ucControlData.Range.Value - ucControlData.Range.LargeChange)
        End If
        ResizeRepaintBar()
    End Sub

    Private Sub ResizeRepaintBar()
        '値を再設定し、描画を行う
        Dim ThumbX As Integer '描画開始地点の再設定を行う
        Dim ValueFLG As Boolean = True '値が変更可能であるかどうか


        ' These clamps cover the wheel and timer paths, which add or subtract a step without
        ' checking the range.
        If ucControlData.Range.Value < ucControlData.Range.Minimum Then
            ucControlData.Range.Value = ucControlData.Range.Minimum
        End If

        If ucControlData.Range.Value > ucControlData.Range.Maximum Then
            ucControlData.Range.Value = ucControlData.Range.Maximum
        End If

        ' The flag stays True when the value is unchanged, so the repaint below still happens and
        ' ValueChanging is not raised.
        If ucControlData.Range.PreviousValue <> ucControlData.Range.Value Then
            RaiseEvent ValueChanging(ucControlData.Range.Value, ValueFLG)
        End If

        If ValueFLG = False Then
            ucControlData.Range.Value = ucControlData.Range.PreviousValue
            Exit Sub
        End If

        '値から描画位置を求める
        ThumbX = Fix((ucControlData.Track.TrackLength / (ucControlData.Range.Maximum - ucControlData.Range.Minimum + 1)) * (ucControlData.Range.Value - ucControlData.Range.Minimum) + ucControlData.Track.TrackStart)

        '余り物を0や右端に寄せてしまう
        If ucControlData.Range.Value = ucControlData.Range.Minimum Then
            ThumbX = ucControlData.Track.TrackStart
        ElseIf ucControlData.Range.Value = ucControlData.Range.Maximum Then
            ThumbX = ucControlData.Track.TrackEnd
        End If

        Dim g As Graphics
        g = Graphics.FromImage(Me.Display.Image)
        Dim r As New Rectangle(0, 0, Me.Size.Width, Me.Size.Height)


        ucControlData.Track.ThumbPosition = ThumbX
        ' Later layers overdraw earlier ones: background, frame, bar, arrows, then the hover
        ' outline on top.
        g.DrawImage(ucControlData.Background.Picture, 0, 0, r, GraphicsUnit.Pixel)
        Call PaintFrameSet(g)
        Call PaintDragBar(g, ThumbX)
        Call PaintArrows(g)
        Call PaintArrowHover(g)
        g.Dispose()

        ' Recording the drawn value here is what makes the next call raise ValueChanging only for
        ' a real change.
        ucControlData.Range.PreviousValue = ucControlData.Range.Value
    End Sub


    'バー：バーの描画を行う
    Private Sub PaintDragBar(ByRef g As Graphics, ByVal DragBarStartPos As Integer)
        ' The source rectangle takes the top-left ThumbSize by (Height - Border.Width) region of
        ' the bar image, drawn unscaled with its top at Border.Width.
        Dim r As New Rectangle(0, 0, ucControlData.Track.ThumbSize, Me.Size.Height - ucControlData.Border.Width)
        If ucControlData.Track.TrackImage Is Nothing Then


            Dim dragbarimage As Bitmap
            Dim r2 As Rectangle
            Dim sb As SolidBrush
            Dim g_1 As Graphics


            ' The gray fallback is built anew on every call and is 2 × Border.Width shorter than
            ' the control, so it fits inside the top and bottom borders.
            dragbarimage = New Bitmap(ucControlData.Track.ThumbSize, Me.Size.Height - ucControlData.Border.Width * 2)
            sb = New System.Drawing.SolidBrush(System.Drawing.Color.Gray)
            g_1 = Graphics.FromImage(dragbarimage)
            r2 = New Rectangle(0, 0, dragbarimage.Width, dragbarimage.Height)
            g_1.FillRectangle(sb, r2)
            sb.Dispose()
            g_1.Dispose()

            g.DrawImage(dragbarimage, DragBarStartPos, ucControlData.Border.Width, r, GraphicsUnit.Pixel)
            dragbarimage.Dispose()
        Else
            g.DrawImage(ucControlData.Track.TrackImage, DragBarStartPos, ucControlData.Border.Width, r, GraphicsUnit.Pixel)
        End If
    End Sub

    'バー;左右のつまみの描画を行う
    Private Sub PaintArrows(ByRef g As Graphics)
        ' d is reused for both generated arrows because they share a size, while d2 is needed only
        ' for the right half of a supplied bitmap.
        Dim d, d2 As Rectangle
        Dim vlinebitmap, vlinebitmap2 As Bitmap       'つまみを作る画像
        Dim baseBrush As SolidBrush                   'つまみ(ベース)を作る
        Dim vlinebitmapGraphics, vlinebitmapGraphics2 As Graphics 'つまみを作成
        Dim points() As Point


        ' Hidden arrows draw nothing, but their zones only stop being excluded from the track
        ' after csPaint recomputes TrackStart.
        If ucControlData.ShowThumbs = False Then
            Exit Sub
        End If

        ' Each generated arrow is a white triangle on a black background that MakeTransparent
        ' removes, so only the triangle covers the layers below.
        If ucControlData.ThumbStyle.ThumbBitmap Is Nothing Then

            '左右両方のつまみを生成
            vlinebitmap = New Bitmap(ucControlData.ThumbStyle.ThumbWidth, Me.Size.Height)
            ' The right arrow bitmap is filled and drawn only after the left one is finished.
            vlinebitmap2 = New Bitmap(ucControlData.ThumbStyle.ThumbWidth, Me.Size.Height)
            baseBrush = New SolidBrush(Color.Black)
            d = New Rectangle(0, 0, vlinebitmap.Width, vlinebitmap.Height)
            vlinebitmapGraphics = Graphics.FromImage(vlinebitmap)
            vlinebitmapGraphics.FillRectangle(baseBrush, d)

            '左の三角
            points = New Point() {New Point(ucControlData.ThumbStyle.ThumbWidth \ 5, Me.Size.Height \ 2), _
                                  New Point((ucControlData.ThumbStyle.ThumbWidth \ 5) * 4, Me.Size.Height \ 5), _
                                  New Point((ucControlData.ThumbStyle.ThumbWidth \ 5) * 4, (Me.Size.Height \ 5) * 4)}

            ' With ThumbWidth 20 and Height 30, the left triangle points are (4,15), (16,6) and
            ' (16,24), giving a point facing left.
            vlinebitmapGraphics.FillPolygon(Brushes.White, points, System.Drawing.Drawing2D.FillMode.Winding)

            vlinebitmapGraphics.Dispose()
            vlinebitmap.MakeTransparent(Color.Black)
            g.DrawImage(vlinebitmap, 0, 0, d, GraphicsUnit.Pixel)
            vlinebitmap.Dispose()

            ' With the same numbers, the right triangle is (4,6), (4,24) and (16,15), mirrored to
            ' point right, and it is drawn starting at Width - ThumbWidth.
            points = New Point() {New Point(ucControlData.ThumbStyle.ThumbWidth \ 5, Me.Size.Height \ 5), _
                                  New Point(ucControlData.ThumbStyle.ThumbWidth \ 5, (Me.Size.Height \ 5) * 4), _
                                  New Point((ucControlData.ThumbStyle.ThumbWidth \ 5) * 4, Me.Size.Height \ 2)}


            '右の三角
            vlinebitmapGraphics2 = Graphics.FromImage(vlinebitmap2)
            vlinebitmapGraphics2.FillRectangle(baseBrush, d)
            vlinebitmapGraphics2.FillPolygon(Brushes.White, points, System.Drawing.Drawing2D.FillMode.Winding)
            vlinebitmapGraphics2.Dispose()
            vlinebitmap2.MakeTransparent(Color.Black)
            g.DrawImage(vlinebitmap2, Me.Size.Width - ucControlData.ThumbStyle.ThumbWidth, 0, d, GraphicsUnit.Pixel)
            vlinebitmap2.Dispose()


        Else
            '画像が設定されている場合

            '左の三角形を作り、画像合成
            d = New Rectangle(0, 0, ucControlData.ThumbStyle.ThumbBitmap.Width \ 2, ucControlData.ThumbStyle.ThumbBitmap.Height)
            '右の三角形を作り、画像合成
            d2 = New Rectangle(ucControlData.ThumbStyle.ThumbBitmap.Width \ 2, 0, ucControlData.ThumbStyle.ThumbBitmap.Width \ 2, ucControlData.ThumbStyle.ThumbBitmap.Height)
            'スライダーバー全体の大きさが定義された画像よりも大きい（枠にはみ出す事が有り得ない）場合には線を常に中央に寄せる
            If ucControlData.ThumbStyle.ThumbBitmap.Width \ 2 <= ucControlData.ThumbStyle.ThumbWidth AndAlso _
                ucControlData.ThumbStyle.ThumbBitmap.Height <= Me.Size.Height Then
                ' The left half of the bitmap goes to the left and the right half to the right. A
                ' 24×16 bitmap with ThumbWidth 20 and Height 30 fits, so each half is centred: x =
                ' (20 - 12) \ 2 = 4, y = (30 - 16) \ 2 = 7.
                g.DrawImage(ucControlData.ThumbStyle.ThumbBitmap, (ucControlData.ThumbStyle.ThumbWidth - ucControlData.ThumbStyle.ThumbBitmap.Width \ 2) \ 2, (Me.Size.Height - ucControlData.ThumbStyle.ThumbBitmap.Height) \ 2, d, GraphicsUnit.Pixel)
                g.DrawImage(ucControlData.ThumbStyle.ThumbBitmap, Me.Size.Width - ucControlData.ThumbStyle.ThumbWidth + (ucControlData.ThumbStyle.ThumbWidth - ucControlData.ThumbStyle.ThumbBitmap.Width \ 2) \ 2, (Me.Size.Height - ucControlData.ThumbStyle.ThumbBitmap.Height) \ 2, d2, GraphicsUnit.Pixel)

            Else
                'それ以外の場合、左右にそのままの大きさで合成
                g.DrawImage(ucControlData.ThumbStyle.ThumbBitmap, 0, 0, d, GraphicsUnit.Pixel)
                ' A half that does not fit is drawn unscaled from the top edge, flush to the left
                ' or right edge of the control.
                g.DrawImage(ucControlData.ThumbStyle.ThumbBitmap, Me.Size.Width - ucControlData.ThumbStyle.ThumbBitmap.Width \ 2, 0, d2, GraphicsUnit.Pixel)
            End If
        End If

    End Sub

    '機能：枠線の描画を行う
    Private Sub PaintFrameSet(ByRef g As Graphics)
        ' The frame encloses only the track, from one border width left of TrackStart across Width
        ' - 2 × TrackStart pixels, and leaves the arrow zones outside it.
        If ucControlData.Border.Width > 0 Then
            Dim pn As New Pen(ucControlData.Border.BorderColor, ucControlData.Border.Width)
            ' With TrackStart 21, Border.Width 1 and a 200×30 control, the rectangle is x 20,
            ' width 158, height 29.
            g.DrawRectangle(pn, ucControlData.Track.TrackStart - ucControlData.Border.Width, 0, Me.Size.Width - ucControlData.Track.TrackStart * 2, Me.Size.Height - ucControlData.Border.Width)
            pn.Dispose()
        End If
    End Sub

#End Region


    ' コントロールのマウスイベントに対応するプライベートメソッド
#Region "Display_Click"
    ''' <summary>
    ''' Click ends a drag that MouseDown started, since MouseUp leaves IsThumbGrabbed set.
    ''' </summary>
    Private Sub csMouseClick_Display(ByVal sender As Object, ByVal e As EventArgs) Handles Display.Click

        If ucControlData.IsInteractive = False Then
            Exit Sub
        End If

        If ucControlData.IsThumbGrabbed = True Then
            ucControlData.IsThumbGrabbed = False
            Exit Sub
        End If
    End Sub
#End Region

#Region "Display_MouseDown"


    Private Sub csMouseDown_Display(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Display.MouseDown
        If ucControlData.IsInteractive = False Then
            Exit Sub
        End If

        ' Both edges count as hits, so a press on X = ThumbPosition + ThumbSize still grabs the
        ' bar.
        If e.X >= ucControlData.Track.ThumbPosition _
    AndAlso e.X <= (ucControlData.Track.ThumbPosition + ucControlData.Track.ThumbSize) Then
            ucControlData.IsThumbGrabbed = True
            ' This reduces to e.X - ThumbPosition: how far into the bar the press landed, which
            ' DragThumbTo subtracts while dragging.
            ucControlData.Track.DragOffset = e.X - ucControlData.Track.TrackStart - (ucControlData.Track.ThumbPosition - ucControlData.Track.TrackStart)
            Exit Sub
        End If
        ' Pressing an arrow only starts the timer; the first SmallChange step happens on its first
        ' Tick.
        If ucControlData.ShowThumbs = True And ucControlData.Track.State <> TrackState.Dragging Then
            If ucControlData.Track.State = TrackState.HoverLeft OrElse ucControlData.Track.State = TrackState.HoverRight Then
                RepeatTimer.Enabled = True
            End If
        End If

        ' Track.State comes from the last MouseMove, so a press on the track beside the bar moves
        ' the value one LargeChange toward the pressed position.
        If ucControlData.Track.State = TrackState.Dragging Then
            '値が含まれる場所にジャンプする
            JumpToValue(PositionToValue(e.X))
        End If
    End Sub

#End Region

#Region "Display_MouseLeave"
    Private Sub csMouseLeave_Display(ByVal sender As Object, ByVal e As System.EventArgs) Handles Display.MouseLeave


        Dim MakePointLine As Boolean = False
        ' A hover outline is painted only for the arrow states, so only those need the repaint
        ' below to remove it.
        If ucControlData.Track.State = TrackState.HoverRight OrElse ucControlData.Track.State = TrackState.HoverLeft Then
            MakePointLine = True
        End If
        ' State is set to Idle first, so the repaint's PaintArrowHover draws no outline.
        ucControlData.Track.State = TrackState.Idle
        If MakePointLine = True Then
            Call ResizeRepaintBar()
            Me.Display.Refresh()
        End If
        ucControlData.IsThumbGrabbed = False
        RepeatTimer.Enabled = False
        ucControlData.Track.DragOffset = 0
        ucControlData.IsMouseInside = False
        ' Raised on every leave, whether or not the value changed.
        RaiseEvent ChangeCompleted()
    End Sub

#End Region

#Region "ステータスバーの識別と描画"
    Private Sub PaintArrowHover(ByRef g As Graphics)
        Dim leftOutline As Rectangle
        Dim Pe As Pen

        Dim rightOutline As Rectangle
        Dim Pe2 As Pen

        If ucControlData.Track.State = TrackState.HoverLeft Then

            ' The outlines are one pixel inside the arrow zone so that the 1-pixel pen stays
            ' within the bitmap.
            leftOutline = New Rectangle(0, 0, ucControlData.ThumbStyle.ThumbWidth - 1, Me.Size.Height - 1)
            Pe = New Pen(Color.Aqua, 1)
            g.DrawRectangle(Pe, leftOutline)
            Pe.Dispose()

        ElseIf ucControlData.Track.State = TrackState.HoverRight Then
            rightOutline = New Rectangle(Me.Size.Width - ucControlData.ThumbStyle.ThumbWidth - 1, 0, ucControlData.ThumbStyle.ThumbWidth, Me.Size.Height - 1)
            Pe2 = New Pen(Color.Aqua, 1)
            g.DrawRectangle(Pe2, rightOutline)
            Pe2.Dispose()
        End If

    End Sub

#End Region


#Region "Display_MouseMove"
    Private Sub csMouseMove_Display(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Display.MouseMove
        ' Taking focus lets Display receive mouse wheel messages; it happens even when the control
        ' is not interactive.
        Display.Focus()
        If ucControlData.IsInteractive = False Then
            Exit Sub
        End If

        ucControlData.IsMouseInside = True
        If ucControlData.IsThumbGrabbed = True Then
            DragThumbTo(e.X)
            Display.Refresh()
        ElseIf ucControlData.ShowThumbs = True Then
            ' With the example geometry, X below 21 is the left zone, and X above TrackEnd +
            ' ThumbSize = 178 is the right zone.
            If e.X < ucControlData.Track.TrackStart Then
                ' Staying in the same zone returns early, so the outline is drawn once and not on
                ' every move.
                If ucControlData.Track.State = TrackState.HoverLeft Then
                    Exit Sub
                End If
                ucControlData.Track.State = TrackState.HoverLeft
                Dim g As Graphics = Graphics.FromImage(Display.Image)
                Call PaintArrowHover(g)
                g.Dispose()
                Display.Refresh()
            ElseIf e.X > ucControlData.Track.TrackEnd + ucControlData.Track.ThumbSize Then
                If ucControlData.Track.State = TrackState.HoverRight Then
                    Exit Sub
                End If
                ucControlData.Track.State = TrackState.HoverRight
                Dim g As Graphics = Graphics.FromImage(Display.Image)
                Call PaintArrowHover(g)
                g.Dispose()
                Display.Refresh()
            Else
                ' Entering the track needs a full repaint, because only ResizeRepaintBar removes
                ' an outline left by an arrow zone.
                ucControlData.Track.State = TrackState.Dragging
                ResizeRepaintBar()
                Display.Refresh()
            End If
            Display.Refresh()
        Else
            ' With arrows hidden, every position counts as track, so a press always jumps toward
            ' the pointer.
            ucControlData.Track.State = TrackState.Dragging
        End If
    End Sub
#End Region


#Region "Display_MouseUp"
    Private Sub csMouseUp_Display(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Display.MouseUp
        If ucControlData.IsInteractive = False Then
            Exit Sub
        End If

        ' Stops auto-repeat, but IsThumbGrabbed stays set until Click or MouseLeave.
        RepeatTimer.Enabled = False
        ucControlData.Track.DragOffset = 0
    End Sub
#End Region


#Region "csMouseWheel_Display;MouseWheelの制御"
    Private Sub csMouseWheel_Display(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Display.MouseWheel
        ' The wheel is ignored during a drag and until MouseMove has marked the pointer as inside.
        If ucControlData.IsThumbGrabbed = False Then
            If ucControlData.IsMouseInside = False Then
                Exit Sub
            End If

            ' A negative Delta lowers the value by SmallChange and any other Delta raises it;
            ' ResizeRepaintBar then clamps the result.
            If e.Delta < 0 Then
                ucControlData.Range.Value = ucControlData.Range.Value - ucControlData.Range.SmallChange
                ResizeRepaintBar()
            Else
                ucControlData.Range.Value = ucControlData.Range.Value + ucControlData.Range.SmallChange
                ResizeRepaintBar()
            End If
            Me.Display.Refresh()

        End If

    End Sub
#End Region


#Region "タイマー"
    Private Sub csTimer_RepeatTimer(ByVal sender As Object, ByVal e As EventArgs) Handles RepeatTimer.Tick

        ' The cursor position is read fresh on each tick, so holding the button over the track
        ' keeps stepping toward the pointer as it moves.
        If ucControlData.Track.State = TrackState.Dragging Then
            Dim CPos As Point = Display.PointToClient(Windows.Forms.Cursor.Position)
            JumpToValue(PositionToValue(CPos.X))
        ElseIf ucControlData.Track.State = TrackState.HoverLeft Then
            ' The value is stepped and then clamped to the range by ResizeRepaintBar.
            ucControlData.Range.Value -= ucControlData.Range.SmallChange
            ResizeRepaintBar()
        ElseIf ucControlData.Track.State = TrackState.HoverRight Then
            ucControlData.Range.Value += ucControlData.Range.SmallChange
            ResizeRepaintBar()
        End If
        Display.Refresh()
    End Sub
#End Region


#Region "変換処理"

    'クリックされた場所の座標から値へ変換する処理
    Private Function PositionToValue(ByVal cpos As Integer) As Integer
        Dim intValue As Integer
        ' Same mapping as DragThumbTo but without DragOffset or clamping: X 90 gives Fix((90 - 21)
        ' / 1.366) = 50. Positions outside the track give values outside the range, which
        ' JumpToValue approaches and ResizeRepaintBar clamps.
        intValue = Fix((cpos - ucControlData.Track.TrackStart) / (ucControlData.Track.TrackLength / (ucControlData.Range.Maximum - ucControlData.Range.Minimum + 1))) + ucControlData.Range.Minimum


        Return intValue

    End Function

#End Region

End Class
