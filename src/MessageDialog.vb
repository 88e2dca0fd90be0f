''' <summary>
''' Shows a borderless dialog with rounded corners that draws itself onto a single picture. The
''' second constructor paints a gradient into _background, copies it into Display.Image, clips the
''' window to a rounded region and adds close and OK labels that receive Display.Image. The Draw
''' methods repaint an area from _background before drawing text or image parts over it, so repeated
''' draws do not stack. Clicking OK raises Confirmed and then closes with OK; the close label closes
''' with Cancel.
''' </summary>
Public Class MessageDialog

#Region " Winduws API のプロトタイプ宣言 "
    '円で切り取る関数
    Private Declare Function CreateRoundRectRgn Lib "gdi32" (ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer) As Integer
    Private Declare Function SetWindowRgn Lib "user32" (ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Boolean) As Integer
#End Region

    Private WithEvents cmdClose As GraphicalLabel
    Private WithEvents cmdOK As GraphicalLabel
    Friend _background As Bitmap

    Public Delegate Sub ConfirmAction()

    ''' <summary>
    ''' Raised before DialogResult is set and Close is called, so handlers run while the dialog is
    ''' still open.
    ''' </summary>
    Public Event Confirmed As ConfirmAction

    Private Sub Display_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Display.Click
    End Sub

    Private Sub CmdClose_Click() Handles cmdClose.LeftClicked
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub CmdOK_Click() Handles cmdOK.LeftClicked
        RaiseEvent Confirmed()

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    ''' <summary>
    ''' X, Y, W and H give both the target and the source area in _background. For example, X=10,
    ''' Y=20, W=100, H=30 first restores background pixels (10,20)-(110,50), then draws the text
    ''' inside that rectangle. Passing False for 画像を描画 draws the text over whatever is already
    ''' there.
    ''' </summary>
    Friend Sub DrawText(ByVal Titles As String, ByVal X As Integer, ByVal Y As Integer,
                        ByVal W As Integer, ByVal H As Integer, ByVal Color As Color,
                        Optional ByVal 縦線位置 As StringAlignment = StringAlignment.Near,
                        Optional ByVal 横線位置 As StringAlignment = StringAlignment.Center,
                        Optional ByVal 画像を描画 As Boolean = True)

        Dim Fonts As New System.Drawing.Font("MS UI Gothic", 14)
        Dim Myg As System.Drawing.Graphics

        Dim u As New System.Drawing.Rectangle(X, Y, W, H)
        Myg = Graphics.FromImage(Display.Image)
        If 画像を描画 Then
            Myg.DrawImage(_background, X, Y, u, GraphicsUnit.Pixel)
        End If
        Dim Rect As New System.Drawing.RectangleF(X, Y, W, H)
        Helpers.DrawColoredText(Myg, Titles, Fonts, Rect, Color, 縦線位置, 横線位置, False)
        Myg.Dispose()
        Fonts.Dispose()

    End Sub
    Friend Sub DrawBackgroundPart(ByVal X As Integer, ByVal Y As Integer, ByVal W As Integer, ByVal H As Integer)
        Dim Myg As System.Drawing.Graphics = Graphics.FromImage(Display.Image)
        Myg.DrawImage(_background, X, Y, New System.Drawing.Rectangle(X, Y, W, H), GraphicsUnit.Pixel)
        Myg.Dispose()
    End Sub
    ''' <summary>
    ''' The part (x1,y1,W,H) of Img is drawn at (dx,dy). With FullRect, the W×H destination area is
    ''' first restored from _background, so see-through pixels in Img show the dialog background
    ''' instead of an earlier drawing.
    ''' </summary>
    Friend Sub DrawImageLayer(ByRef Img As Bitmap, ByVal dx As Integer, ByVal dy As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal W As Integer, ByVal H As Integer, Optional ByVal FullRect As Boolean = True)
        Dim Myg As System.Drawing.Graphics = Graphics.FromImage(Display.Image)
        Dim u As New System.Drawing.Rectangle(x1, y1, W, H)

        If FullRect Then
            Myg.DrawImage(_background, dx, dy, New System.Drawing.Rectangle(dx, dy, W, H), GraphicsUnit.Pixel)
        End If
        Myg.DrawImage(Img, dx, dy, u, GraphicsUnit.Pixel)
        Myg.Dispose()
    End Sub

    ''' <summary>
    ''' The constructor that takes a position and size leaves this False, so a caller must set it to
    ''' True to turn the OK label on.
    ''' </summary>
    Friend Property OkEnabled As Boolean
        Get
            Return cmdOK.IsActive
        End Get
        Set(ByVal value As Boolean)
            cmdOK.IsActive = value
        End Set
    End Property


    ''' <summary>
    ''' Builds no background, labels or rounded region, so the Draw methods and OkEnabled can only
    ''' be used after the other constructor.
    ''' </summary>
    Public Sub New()
        'この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()
    End Sub

    Public Sub New(ByVal フォームの位置 As System.Drawing.Point, ByVal フォームのサイズ As System.Drawing.Size,
                   Optional ByVal OKボタンの文字 As String = "閉じる")

        InitializeComponent()

        'フォームの位置を指定
        Me.Location = フォームの位置
        'フォームの大きさを指定
        Me.Size = フォームのサイズ

        Dim myGr As Graphics
        Dim myBR As Drawing2D.LinearGradientBrush
        Dim CoGr As Graphics
        Dim MePn As Pen

        'ウィンドウの背景を作成(背景色の設定)
        _background = New Bitmap(Me.Size.Width, Me.Size.Height)
        _background.SetResolution(96.012, 96) '横幅、縦幅
        myGr = Graphics.FromImage(_background)

        Dim startColor As System.Drawing.Color = System.Drawing.Color.FromArgb(0, &H8B, &H8B)
        Dim endColor As System.Drawing.Color = System.Drawing.Color.FromArgb(&H41, &H59, &HE1)

        ' The brush runs from the top-left corner to the bottom-right corner. The 1000-pixel pen
        ' along the diagonal fills a 400×300 form, because each corner lies 240 px from the
        ' diagonal, within the pen's 500 px half-width.
        myBR = New Drawing2D.LinearGradientBrush(
            New System.Drawing.Point(0, 0),
            New System.Drawing.Point(フォームのサイズ.Width, フォームのサイズ.Height),
            startColor, endColor
        )
        MePn = New Pen(myBR, 1000)
        myGr.DrawLine(MePn, 0, 0, フォームのサイズ.Width, フォームのサイズ.Height)

        myGr.Dispose()
        MePn.Dispose()
        myBR.Dispose()

        Dim tmpBit As Bitmap
        '表示画面の作成（土台）
        tmpBit = New Bitmap(_background.Width, _background.Height)
        tmpBit.SetResolution(96.012, 96) '横幅、縦幅

        ' Display.Image is a separate copy, so _background stays unchanged and the Draw methods
        ' can restore from it.
        Me.Display.Image = tmpBit

        CoGr = Graphics.FromImage(Display.Image)
        CoGr.DrawImage(_background, 0, 0,
                       New System.Drawing.Rectangle(0, 0, _background.Width, _background.Height),
                       GraphicsUnit.Pixel
                       )
        CoGr.Dispose()

        Dim x As Integer
        Dim res As Integer
        ' Uses window coordinates with 20×20 corner ellipses; passing True to SetWindowRgn makes
        ' the window redraw with the new shape.
        x = CreateRoundRectRgn(0, 0, Me.Size.Width, Me.Size.Height, 20, 20)
        res = SetWindowRgn(CInt(Me.Handle), x, True)

        'ボタンに関して
        cmdClose = New GraphicalLabel(New System.Drawing.Point(Me.Size.Width - 30, 5), New System.Drawing.Size(25, 25))
        With cmdClose
            .Caption = "×"
            .SetImage(Display.Image)
        End With
        Me.Display.Controls.Add(cmdClose)

        ' Placed 100 px from the right edge and 30 px from the bottom edge, so a 400×300 dialog
        ' puts OK at (300,270).
        cmdOK = New GraphicalLabel(New Point(Me.Size.Width - 100, Me.Size.Height - 30), New Size(80, 25))
        With cmdOK
            .Caption = OKボタンの文字
            .FontSize = 14
            .SetImage(Display.Image)
            .IsActive = False
        End With
        Me.Display.Controls.Add(cmdOK)

    End Sub

End Class
