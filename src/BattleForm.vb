''' <summary>
''' Animates one battle in a 400 by 200 picture. The constructor builds a fixed background from a
''' terrain image and two sprite-sheet cells, paints a first frame into Display and shows the form
''' at once. A caller then steps through the fight: RefreshFrame wipes the frame back to that
''' background, and ShowMessage or a damage method draws on top. Each call blocks for its wait time.
''' After construction, the only state that changes is the two gauge values.
''' </summary>
Public Class BattleForm
    '
    ' 画面制御
    '
    Private mBackground As Bitmap
    ''' <summary>
    ''' Pixel offset of the unit's cell in its sprite sheet: the column and row times the 70-pixel
    ''' cell size, so column 2, row 1 gives 140, 70. The monster fields work the same way with 160
    ''' by 128 cells.
    ''' </summary>
    Private mUnitX As Integer
    '   ユニット画像座標
    Private mUnitY As Integer
    '   ユニット画像座標
    Private mMonsterX As Integer
    '   敵画像座標
    Private mMonsterY As Integer
    '   敵画像座標
    Private Const UnitImageSize As Integer = 70
    '   ユニット画像サイズ
    Private Const MonsterImageWidth As Integer = 160
    '   敵画像サイズ
    Private Const MonsterImageHeight As Integer = 128
    '   敵画像サイズ
    '
    ' ゲームデータ
    '
    Private mMonsterHp As Integer = 100
    ''' <summary>
    ''' Both gauges start at 100 and double as bar widths in pixels. Only the damage methods lower
    ''' them, and they clamp at 0.
    ''' </summary>
    Private mUnitHp As Integer = 100
    '
    ' 戦闘
    '
    Public Sub RefreshFrame(ByVal wait As Integer)
        ' Copying the background erases earlier text, so anything drawn after this starts from a
        ' clean frame that shows both gauges.
        Dim g As Graphics
        g = Graphics.FromImage(Display.Image)
        g.DrawImage(mBackground, 0, 0, New Rectangle(0, 0, 400, 200), GraphicsUnit.Pixel)
        DrawMonsterGauge(g)
        DrawUnitGauge(g)
        g.Dispose()
        Display.Refresh()
        System.Threading.Thread.Sleep(wait)
    End Sub
    ''' <summary>
    ''' Nothing is cleared first, so callers run RefreshFrame before this. The text is centred in a
    ''' 300 by 30 band near the top.
    ''' </summary>
    Public Sub ShowMessage(ByVal text As String, ByVal wait As Integer)
        '   攻撃開始メッセージ
        Dim messageFont As Font = New Font("MS UI Gothic", 14, FontStyle.Bold)
        Dim brush As SolidBrush = New SolidBrush(Color.White)
        Dim format As StringFormat
        format = New StringFormat
        format.LineAlignment = StringAlignment.Center
        format.Alignment = StringAlignment.Center
        Dim g As Graphics
        g = Graphics.FromImage(Display.Image)
        g.DrawString(text, messageFont, brush, New RectangleF(50, 20, 300, 30), format)
        g.Dispose()
        Display.Refresh()
        messageFont.Dispose()
        brush.Dispose()
        format.Dispose()
        System.Threading.Thread.Sleep(wait)
    End Sub
    ''' <summary>
    ''' Numeric text is drawn and also subtracted from the monster gauge. The text ミス or any other
    ''' non-numeric text is only drawn. With the gauge at 30, the text 45 leaves it at 0. The gauge
    ''' is redrawn before Refresh, so the text and the bar change together.
    ''' </summary>
    Public Sub ShowMonsterDamage(ByVal text As String, ByVal wait As Integer)
        Dim damageFont As Font = New Font("MS UI Gothic", 18, FontStyle.Bold)
        Dim brush As SolidBrush = New SolidBrush(Color.Red)
        Dim format As StringFormat
        Dim g As Graphics
        format = New StringFormat
        format.LineAlignment = StringAlignment.Far
        format.Alignment = StringAlignment.Center
        g = Graphics.FromImage(Display.Image)
        g.DrawString(text, damageFont, brush, New RectangleF(250, 110, 70, 70), format)
        If Not text = "ミス" AndAlso IsNumeric(text) Then
            mMonsterHp -= CInt(text)
            If mMonsterHp < 0 Then mMonsterHp = 0
        End If
        DrawMonsterGauge(g)
        g.Dispose()
        Display.Refresh()
        damageFont.Dispose()
        brush.Dispose()
        format.Dispose()
        System.Threading.Thread.Sleep(wait)
    End Sub
    ''' <summary>
    ''' Works like ShowMonsterDamage but for the unit gauge, with the text left-aligned. DoEvents
    ''' lets pending window messages run before the thread sleeps.
    ''' </summary>
    Public Sub ShowUnitDamage(ByVal text As String, ByVal wait As Integer)
        Dim damageFont As Font = New Font("MS UI Gothic", 18, FontStyle.Bold)
        Dim brush As SolidBrush = New SolidBrush(Color.Red)
        Dim format As StringFormat
        Dim g As Graphics
        format = New StringFormat
        format.LineAlignment = StringAlignment.Far
        format.Alignment = StringAlignment.Near
        g = Graphics.FromImage(Display.Image)
        g.DrawString(text, damageFont, brush, New RectangleF(100, 110, 70, 70), format)
        If Not text = "ミス" AndAlso IsNumeric(text) Then
            mUnitHp -= CInt(text)
            If mUnitHp < 0 Then mUnitHp = 0
        End If
        DrawUnitGauge(g)
        g.Dispose()
        Display.Refresh()
        damageFont.Dispose()
        brush.Dispose()
        format.Dispose()
        Application.DoEvents()
        System.Threading.Thread.Sleep(wait)
    End Sub
    ''' <summary>
    ''' The background is copied over the 100 by 3 strip first, because a shorter new bar would not
    ''' cover the old one. The bar is blue from 50, orange from 25 and red below that, so a value of
    ''' 30 gives a 30-pixel orange bar.
    ''' </summary>
    Private Sub DrawMonsterGauge(ByRef g As Graphics)
        Dim area As Rectangle
        Dim brush As SolidBrush
        area = New Rectangle(250, 190, 100, 3)
        g.DrawImage(mBackground, 250, 190, area, GraphicsUnit.Pixel)
        area = New Rectangle(250, 190, mMonsterHp, 3)
        If mMonsterHp >= 50 Then
            brush = New SolidBrush(Color.Blue)
        ElseIf mMonsterHp >= 25 Then
            brush = New SolidBrush(Color.Orange)
        Else
            brush = New SolidBrush(Color.Red)
        End If
        g.FillRectangle(brush, area)
        brush.Dispose()
    End Sub
    ''' <summary>
    ''' The bar is anchored to the strip's right end: at 70 it runs from x 80 to 150, so it shrinks
    ''' toward the right as the value falls.
    ''' </summary>
    Private Sub DrawUnitGauge(ByRef g As Graphics)
        Dim area As Rectangle
        Dim brush As SolidBrush
        area = New Rectangle(50, 190, 100, 3)
        g.DrawImage(mBackground, 50, 190, area, GraphicsUnit.Pixel)
        area = New Rectangle(50 + (100 - mUnitHp), 190, mUnitHp, 3)
        If mUnitHp >= 50 Then
            brush = New SolidBrush(Color.Blue)
        ElseIf mUnitHp >= 25 Then
            brush = New SolidBrush(Color.Orange)
        Else
            brush = New SolidBrush(Color.Red)
        End If
        g.FillRectangle(brush, area)
        brush.Dispose()
    End Sub
    Public Sub CloseForm()
        Me.Close()
    End Sub
    ' フォーム表示用データ
    Public Sub New(ByVal position As Point, ByVal unitLevel As Integer, ByVal monsterLevel As Integer, ByVal terrain As Integer)
        Dim col As Integer
        Dim g As Graphics
        Dim row As Integer
        '
        InitializeComponent()
        '
        ' フォームの表示
        '
        Location = position
        Size = New Size(400, 200)
        '
        '   画像
        '
        Globals.Economy.TryGetIconPosition("ユニット", unitLevel, row, col)
        mUnitX = UnitImageSize * col
        mUnitY = UnitImageSize * row
        Globals.Economy.TryGetIconPosition("モンスター", monsterLevel, row, col)
        mMonsterX = MonsterImageWidth * col
        mMonsterY = MonsterImageHeight * row
        '
        mBackground = New Bitmap(400, 200)
        ' 背景ビットマップを作成
        mBackground.SetResolution(96.012, 96.012)
        ' 解像度を設定
        g = Graphics.FromImage(mBackground)
        ' ビットマップのGraphicsオブジェクトを作成
        Select Case terrain
            ' Terrain codes 2, 11 and 12 use 背景海, and every other code uses 背景陸.
            Case 2, 11, 12
                ' 背景
                g.DrawImage(Globals.Images.GetImage("背景海"), 0, 0, New Rectangle(0, 0, 400, 200), GraphicsUnit.Pixel)
            Case Else
                ' 背景
                g.DrawImage(Globals.Images.GetImage("背景陸"), 0, 0, New Rectangle(0, 0, 400, 200), GraphicsUnit.Pixel)
        End Select
        ' 敵
        g.DrawImage(Globals.Images.GetImage("モンスター一覧"), 0, 50, New Rectangle(mMonsterX, mMonsterY, MonsterImageWidth, MonsterImageHeight), GraphicsUnit.Pixel)
        ' ユニット
        g.DrawImage(Globals.Images.GetImage("ユニット一覧"), 230, 108, New Rectangle(mUnitX, mUnitY, UnitImageSize, UnitImageSize), GraphicsUnit.Pixel)
        ' mBackground must be finished here, before DrawUnitGauge below, because that method
        ' erases its strip by copying from it.
        g.Dispose()
        '
        '   ステータス
        '
        '
        Dim screen As Bitmap = New Bitmap(400, 200)
        ' ビットマップを作成
        screen.SetResolution(96.012, 96.012)
        ' 解像度を設定
        g = Graphics.FromImage(screen)
        ' ビットマップのGraphicsオブジェクトを作成
        '
        ' HPゲージ
        '
        g.DrawImage(mBackground, 0, 0, New Rectangle(0, 0, 400, 200), GraphicsUnit.Pixel)
        ' The monster gauge first appears on the next RefreshFrame or ShowMonsterDamage.
        DrawUnitGauge(g)
        g.Dispose()
        '   画像設定
        Display.Image = screen
        ' フォームを表示する
        Show()
    End Sub
End Class
