'****************************************************************************
'* MapWidget用LookMapクラス
'****************************************************************************
Public Class MapEntry
	Private _MapID As String 'MapID
	Private _AreaID As Integer 'エリアID
	Private _AreaColor As String 'マップの色
	Private _Visible As Boolean '表示/非表示
	Public Property Id() As Integer
		Get
			Return _AreaID
		End Get
		Set(ByVal Value As Integer)
			_AreaID = Value
		End Set
	End Property
	''' <summary>
	''' Name is the key AddEntry uses in the Collection and the value that AreaHovered reports.
	''' </summary>
	Public Property Name() As String
		Get
			Return _MapID
		End Get
		Set(ByVal Value As String)
			_MapID = Value
		End Set
	End Property

	''' <summary>
	''' Mask colour as six lowercase hex digits; MouseMove compares it with a lowercased RRGGBB
	''' string, so an uppercase value here never matches.
	''' </summary>
	Public Property Code() As String
		Get
			Return _AreaColor
		End Get
		Set(ByVal Value As String)
			_AreaColor = Value
		End Set
	End Property

	Public Property IsShown() As Boolean
		Get
			Return _Visible
		End Get
		Set(ByVal Value As Boolean)
			_Visible = Value
		End Set
	End Property
End Class

'****************************************************************************
'* マップウィジェットクラス
'****************************************************************************
Public Class MapView
	''' <summary>
	''' Draws the fog and hover highlights into its own PictureBox. Area images come from Images
	''' under AreaImageName &amp; Id and AreaMonoImageName &amp; Id, plus the single mask
	''' AreaMaskImageName.
	''' </summary>
	Private ListLookedMap As Collection 'WidgetのLookedMap一覧
	Private WithEvents Disp As PictureBox '表示させるPictureBoxオブジェクト
	Private AreaImageName As String, AreaMaskImageName As String, AreaMonoImageName As String 'エリア画像のキー
	''' <summary>
	''' Copy of the last RenderEntries result, without any hover highlight; RedrawCanvas restores
	''' from it.
	''' </summary>
	Private AreaBaseImage As Bitmap 'ベースのマップ
	Private MapWidth As Integer, MapHeight As Integer 'マップサイズ
	Private PrevPointColor As String 'マウス移動をした時の色
	''' <summary>
	''' 0 means no area; MouseMove sets it to the area under the cursor.
	''' </summary>
	Private HoveredAreaId As Integer 'マウスクリックしたときのID

	'Widget用イベント
	Public Event AreaHovered As AreaNameHandler
	Public Event AreaClicked As AreaIdHandler
	Public Event BackgroundHovered As BackgroundHandler

	'オブジェクト名称(義務)
	Public Function GetMapClassName() As String
		GetMapClassName = "clsMap"
	End Function

	'FogMapをセット
	Public Sub RenderEntries()
		Dim Bmp As Bitmap
		Dim g As Graphics

		'マップを作成
		Bmp = New Bitmap(MapWidth, MapHeight)
		g = Graphics.FromImage(Bmp)
		'全体を黒く塗りつぶし
		g.FillRectangle(Brushes.Black, 0, 0, MapWidth, MapHeight)
		'探索済エリアを作成
		For Each LookMap As MapEntry In ListLookedMap
			With LookMap
				If .IsShown = True Then
					g.DrawImage(Images.GetImage(AreaImageName & .Id), 0, 0, MapWidth, MapHeight)
				End If
			End With
		Next
		g.Dispose()
		'ベースマップとして保持
		AreaBaseImage.Dispose()
		' A separate copy is kept because Bmp becomes Disp.Image and hover highlights are drawn
		' straight onto it.
		AreaBaseImage = New Bitmap(Bmp)
		'FogMapObjectに表示
		If Disp.Image IsNot Nothing Then Disp.Image.Dispose()
		Disp.Image = Bmp
	End Sub

	'ベースになるマップに戻す
	Public Sub RedrawCanvas()
		Dim g As Graphics

		' Works in place on Disp.Image, which is Nothing until RenderEntries has run once.
		g = Graphics.FromImage(Disp.Image)
		'マップをベースマップに戻す
		g.DrawImage(AreaBaseImage, 0, 0, New Rectangle(0, 0, AreaBaseImage.Width, AreaBaseImage.Height), GraphicsUnit.Pixel)

		g.Dispose()
		'FogMapObjectに表示
		Disp.Refresh()
	End Sub

	'探索済み＆非表示状態を設定
	Public Sub SetEntryShown(ByVal nAreaID As Integer, ByVal bVisible As Boolean)
		For Each LookMap As MapEntry In ListLookedMap
			With LookMap
				If .Id = nAreaID Then
					.IsShown = bVisible
					Exit Sub
				End If
			End With
		Next
	End Sub

	'FogMap用リストを追加
	Public Sub AddEntry(ByVal nAreaID As Integer, ByVal MapID As String, ByVal AreaColor As String, ByVal bVisible As Boolean)
		Dim WidgetLookedMap As New MapEntry

		With WidgetLookedMap
			.Id = nAreaID
			.Name = MapID
			.Code = AreaColor
			.IsShown = bVisible
		End With

		' A second entry with the same MapID makes Collection.Add throw ArgumentException out of
		' this method.
		ListLookedMap.Add(WidgetLookedMap, WidgetLookedMap.Name)
	End Sub

	'ウィジェットコンストラクタ
	Public Sub New(ByRef Parent As PictureBox, ByVal X As Integer, ByVal Y As Integer, _
	ByVal Width As Integer, ByVal Height As Integer, ByVal areaImage As String, ByVal maskImage As String, ByVal monoImage As String)
		ListLookedMap = New Collection

		MapWidth = Width : MapHeight = Height
		Disp = New PictureBox
		With Disp
			.Location = New Point(X, Y)
			.Size = New Size(Width, Height)
			.Visible = True
			.Enabled = True
		End With
		Parent.Controls.Add(Disp)

		'マップを設定
		AreaBaseImage = New Bitmap(Width, Height)
		AreaImageName = areaImage
		AreaMaskImageName = maskImage
		AreaMonoImageName = monoImage
	End Sub

	'マウスクリックイベント
	Private Sub Disp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Disp.Click
		' A click counts only when the last MouseMove left a matched area recorded.
		If PrevPointColor <> "" Then
			RaiseEvent AreaClicked(HoveredAreaId)
		End If
	End Sub

	'マウスが外へ出たイベント
	Private Sub Disp_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Disp.MouseLeave
		Call RenderEntries()

		PrevPointColor = ""
		RaiseEvent BackgroundHovered()
	End Sub

	'マウスの動き
	Private Sub Disp_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Disp.MouseMove
		Dim Bmp As Bitmap
		Dim Mask As Bitmap
		Dim pColor As Color 'Pointされた座標の色
		Dim pRGB As String
		Dim g As Graphics

		'マップの外(ボタンを押したままのドラッグ)は除外
		If e.X < 0 OrElse e.Y < 0 OrElse e.X >= MapWidth OrElse e.Y >= MapHeight Then Exit Sub
		Bmp = CType(Disp.Image, Bitmap)
		' Read from the displayed image, where unexplored parts are pure black.
		pColor = Bmp.GetPixel(e.X, e.Y)

		'背景は除外
		If pColor.R = 0 AndAlso pColor.G = 0 AndAlso pColor.B = 0 Then
			If PrevPointColor <> "" Then
				Call RenderEntries()
				PrevPointColor = ""
			End If
			RaiseEvent BackgroundHovered()
			Exit Sub
		End If

		'マスク(同色)を取得
		Mask = Images.GetImage(AreaMaskImageName)
		' Same coordinates on the mask, where each area is filled with its own colour.
		pColor = Mask.GetPixel(e.X, e.Y)

		'以前と同じなら何もしない
		pRGB = String.Format("{0:X2}{1:X2}{2:X2}", pColor.R, pColor.G, pColor.B)
		' Moving within one area therefore does not redraw.
		If PrevPointColor = pRGB Then
			Exit Sub
		End If

		'エリアを非表示として再作成
		Call RenderEntries()
		' Stays 0 if no entry has this colour.
		HoveredAreaId = 0
		'一致するエリアを表示
		For Each LookMap As MapEntry In ListLookedMap
			With LookMap
				If .Code = LCase(pRGB) Then
					g = Graphics.FromImage(Disp.Image)
					' Draws the area's mono image unscaled from its top-left corner, over the
					' freshly rendered map.
					g.DrawImage(Images.GetImage(AreaMonoImageName & .Id), 0, 0, New Rectangle(0, 0, MapWidth, MapHeight), GraphicsUnit.Pixel)
					g.Dispose()
					Disp.Refresh()
					HoveredAreaId = .Id
					RaiseEvent AreaHovered(.Name)
					Exit For
				End If
			End With
		Next
		' A colour that matches no area counts as no area, so a click there raises nothing.
		If HoveredAreaId <> 0 Then PrevPointColor = pRGB Else PrevPointColor = ""
	End Sub

	Public Delegate Sub AreaNameHandler(ByVal AreaName As String)
	Public Delegate Sub AreaIdHandler(ByVal AreaID As Integer)
	Public Delegate Sub BackgroundHandler()
End Class
