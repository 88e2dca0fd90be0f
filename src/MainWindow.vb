''' <summary>
''' Main form: loads settings and game data in order, then relays events between the title, kingdom,
''' technology, save/load and intro screens.
''' </summary>
Public Class MainWindow

#Region " 共通領域と画面 "

    Private WithEvents cTitle As TitleScreen
    Private WithEvents cMain As KingdomScreen
    Private WithEvents cTech As TechTreePanel
    Private WithEvents cSaveLoad As SaveMenu
    Private WithEvents cOpening As IntroScreen

#End Region

    ''' <summary>
    ''' While True, FormClosing cancels every close request, so the window cannot be closed from
    ''' TurnBegan until TurnEnded clears it.
    ''' </summary>
    Private closeBlocked As Boolean = False


    Public Sub New()

        MyBase.New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub


    ''' <summary>
    ''' The position is taken from the form and saved with the other settings; STEnd runs last,
    ''' after STInit in Load. A minimized or maximized form saves its normal position.
    ''' </summary>
    Private Sub MainWindow_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        GameState3.Images = Nothing
        GameState3.Saves("left") = CStr(If(Me.WindowState = FormWindowState.Normal, Me.Left, Me.RestoreBounds.Left))
        GameState3.Saves("top") = CStr(If(Me.WindowState = FormWindowState.Normal, Me.Top, Me.RestoreBounds.Top))
        GameState3.Saves.Save()

        StoolsInterop.STEnd()

    End Sub

    Private Sub MainWindow_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If closeBlocked Then
            e.Cancel = True
        End If

    End Sub

    Private Sub MainWindow_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim ver As Version = asm.GetName().Version
        Me.Text = "王国を作ろうⅡ ver" & ver.Major & "." & ver.Minor

        GameState3.Player = Me

        'グローバル変数の実体生成
        GameState3.Images = New ImageCache()
        GameState3.Sounds = New SoundManager()
        GameState3.Game = New FileHelper()   'エラーロクの生成
        GameState3.Saves = New SettingsStore()
        StoolsInterop.STInit(CInt(Me.Handle), 0)

#Region " ウィンドウの初期位置を決める "
        ' A readable setting.xml restores the last window position. Otherwise defaults are filled
        ' in; they must include bgm and se, because step three converts those with CInt.
        If GameState3.Saves.Load(Application.StartupPath & "\setting.xml") Then
            Me.Left = CInt(GameState3.Saves("left"))
            Me.Top = CInt(GameState3.Saves("top"))
        Else
            With GameState3.Saves
                !left = "100"
                !top = "100"
                !bgm = CStr(50)
                !se = CStr(50)
                !messageform = CStr(6)
                !battleshow = CStr(True)
                !autosave = CStr(True)
            End With
        End If
#End Region


        'その他
        GameState3.Profile = New GameState2()
        GameState3.Display = New GameState()
        GameState3.Effects = New SaveData(GameState3.AppTitle)
        GameState3.Table = New Helpers.HeaderCollection()

        ' Each later step runs only while proc_fl is True; step one sets it from LoadTitleScreen
        ' alone.
        Dim proc_fl As Boolean = False

        'ステップ１：ゲームデータの読み込み
        cTitle = New TitleScreen()
        proc_fl = cTitle.LoadTitleScreen(Me)  'タイトル含む。
        If proc_fl Then
            cTitle.SetProgressText("ゲームデータ読み込み")
            Dim staticdat As New SpareScreenA()
            staticdat.LoadGameData(GameState3.AppTitle)
        End If
        'ステップ２：画像データの読込
        If proc_fl Then
            cTitle.SetProgressText("画像データ読み込み")
            Dim setim As New SpareScreenB()
            proc_fl = setim.LoadImages()
        End If
        'ステップ３：サウンドデータの読込
        If proc_fl Then
            cTitle.SetProgressText("サウンドデータ読み込み")
            Dim setkey As New SoundLoader()
            proc_fl = setkey.LoadSounds()
            ' A non-numeric value in the settings makes CInt throw here.
            GameState3.Sounds.Volume = CInt(GameState3.Saves("bgm"))
            GameState3.Sounds.DefaultVolume = CInt(GameState3.Saves("se"))
        End If
        'ステップ４：画面構築
        If proc_fl Then
            GameState3.IsReady = False
            cTitle.SetProgressText("画面構築")
            If GameState3.IsReady Then GameState3.Game.AppendLine(GameState3.LogPath, Now.ToString("yyyy\/MM\/dd HH\:mm\:ss") & " Start")
            If GameState3.IsReady Then GameState3.Game.AppendLine(GameState3.LogPath, "Main")
            ' Assigning a WithEvents field attaches its Handles methods, so no screen event
            ' reaches this form before the screen is built here.
            cMain = New KingdomScreen(Me)
            If GameState3.IsReady Then GameState3.Game.AppendLine(GameState3.LogPath, "Tech")
            cTech = New TechTreePanel(Me)
            If GameState3.IsReady Then GameState3.Game.AppendLine(GameState3.LogPath, "SaveLoad")
            cSaveLoad = New SaveMenu(Me)
            If GameState3.IsReady Then GameState3.Game.AppendLine(GameState3.LogPath, "Opening")
            cOpening = New IntroScreen(Me)
            If GameState3.IsReady Then GameState3.Game.AppendLine(GameState3.LogPath, "LoadHeader")
            GameState3.BuildTableLayouts()

            If GameState3.IsReady Then Me.Text &= " DEBUGMODE"
        End If

        'それ以外
        If proc_fl AndAlso Screen.PrimaryScreen.BitsPerPixel = 32 Then
            cTitle.ShowMenu()
        ElseIf Screen.PrimaryScreen.BitsPerPixel <> 32 Then
            MsgBox("画面の色が32bitでないため、アプリケーションを終了します")
            Me.Close()
        Else
            MsgBox("ファイルがないため、アプリケーションを終了します")
            Me.Close()
        End If

    End Sub


#Region " それぞれのイベントの状態管理 "

#Region " Title "

    Private Sub cTitle_ContinueRequested() Handles cTitle.ContinueRequested
        cSaveLoad.OpenMode("title")
    End Sub

    ''' <summary>
    ''' A new game resets state and plays the opening; the map is built only when MovieFinished
    ''' fires.
    ''' </summary>
    Private Sub cTitle_StartRequested() Handles cTitle.StartRequested

        GameState3.Profile.AdvanceTurn()
        GameState3.Display.ResetGame()
        GameState3.Effects.ResetState()
        GameState3.Sounds.Play("bgm")
        cOpening.Play()

    End Sub

#End Region

#Region " Main "

    Private Sub cMain_AutoSaveNeeded() Handles cMain.AutoSaveNeeded
        cSaveLoad.SaveAutoSlot()
    End Sub

    Private Sub cMain_TurnEnded() Handles cMain.TurnEnded
        closeBlocked = False
        MinimizeBox = True
    End Sub

    Private Sub cMain_SaveLoadPicked(ByVal mode As String) Handles cMain.SaveLoadPicked
        cSaveLoad.OpenMode(mode)
    End Sub

    Private Sub cMain_TechPicked() Handles cMain.TechPicked
        cTech.RedrawTree()
    End Sub

    Private Sub cMain_BlockedTurn() Handles cMain.BlockedTurn
        cTitle.ShowMenu()
        GameState3.Sounds.StopPlaying()
    End Sub

    ''' <summary>
    ''' Blocks closing and hides the minimize box while a turn runs; TurnEnded undoes both.
    ''' </summary>
    Private Sub cMain_TurnBegan() Handles cMain.TurnBegan

        closeBlocked = True
        MinimizeBox = False

    End Sub

#End Region

#Region " Tech "

    Private Sub cTech_ReturnRequested() Handles cTech.ReturnRequested

        cMain.RefreshDisplay()

    End Sub

#End Region

#Region " SaveLoad "

    Private Sub cSaveLoad_Cancelled() Handles cSaveLoad.Cancelled

        cMain.RefreshDisplay()

    End Sub

    ''' <summary>
    ''' The map is generated again before redrawing, because a different game was just loaded.
    ''' </summary>
    Private Sub cSaveLoad_LoadCompleted() Handles cSaveLoad.LoadCompleted

        cMain.GenerateMap()
        GameState3.Sounds.Play("bgm")
        cMain.RefreshDisplay()

    End Sub

    Private Sub cSaveLoad_SaveConfirmed() Handles cSaveLoad.SaveConfirmed
        cTitle.ShowMenu()
        GameState3.Sounds.StopPlaying()
    End Sub

#End Region

#Region " Opening "

    Private Sub cOpening_MovieFinished() Handles cOpening.MovieFinished
        cMain.GenerateMap()
        cMain.RefreshDisplay()
    End Sub

#End Region

#End Region

End Class
