''' <summary>
''' Hosts the game's screens and sets up shared global state on Load. Load creates the global
''' services, restores the window position from setting.xml or writes default settings, then loads
''' game data, images and sounds in order; a False step flag skips every later step. Once the
''' screens are built, their events are routed here, so each screen switch passes through this form.
''' Between TurnBegan and TurnEnded, closeBlocked cancels any close request. FormClosed stores the
''' window position, saves the settings and then calls STEnd, which pairs with the STInit call in
''' Load.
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
    ''' True from TurnBegan until TurnEnded; while set, FormClosing cancels every close attempt,
    ''' whether it comes from the user or from code.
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

        Globals.Images = Nothing
        Globals.Settings("left") = CStr(If(Me.WindowState = FormWindowState.Normal, Me.Left, Me.RestoreBounds.Left))
        Globals.Settings("top") = CStr(If(Me.WindowState = FormWindowState.Normal, Me.Top, Me.RestoreBounds.Top))
        Globals.Settings.Save()

        StoolsInterop.STEnd()

    End Sub

    Private Sub MainWindow_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Cancelling here also stops FormClosed from running, so settings are not saved and STEnd
        ' is not called until the close is allowed.
        If closeBlocked Then
            e.Cancel = True
        End If

    End Sub

    Private Sub MainWindow_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim ver As Version = asm.GetName().Version
        Me.Text = "王国を作ろうⅡ ver" & ver.Major & "." & ver.Minor

        Globals.MainForm = Me

        'グローバル変数の実体生成
        Globals.Images = New ImageCache()
        Globals.Sounds = New SoundManager()
        Globals.Files = New FileHelper()   'エラーロクの生成
        Globals.Settings = New SettingsStore()
        ' The window handle is narrowed to Integer for this call; it is ended by STEnd in
        ' FormClosed.
        StoolsInterop.STInit(CInt(Me.Handle), 0)

#Region " ウィンドウの初期位置を決める "
        ' If Load reports False, the defaults below are only placed in the store, and
        ' Settings.Save in FormClosed writes them out. Values are kept as strings: CStr(True)
        ' gives "True" and CStr(50) gives "50".
        If Globals.Settings.Load(Application.StartupPath & "\setting.xml") Then
            Me.Left = CInt(Globals.Settings("left"))
            Me.Top = CInt(Globals.Settings("top"))
        Else
            With Globals.Settings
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
        Globals.World = New WorldState()
        Globals.Party = New GameState()
        Globals.Economy = New SaveData(Globals.AppTitle)
        Globals.Table = New Helpers.HeaderCollection()

        Dim proc_fl As Boolean = False

        'ステップ１：ゲームデータの読み込み
        cTitle = New TitleScreen()
        ' Only the title screen's result sets the flag for step one; the game data loader's
        ' outcome is not checked, so steps two and three run after it regardless.
        proc_fl = cTitle.LoadTitleScreen(Me)  'タイトル含む。
        If proc_fl Then
            cTitle.SetProgressText("ゲームデータ読み込み")
            Dim staticdat As New GameDataLoader()
            staticdat.LoadGameData(Globals.AppTitle)
        End If
        'ステップ２：画像データの読込
        If proc_fl Then
            cTitle.SetProgressText("画像データ読み込み")
            Dim setim As New ImageLoader()
            proc_fl = setim.LoadImages()
        End If
        'ステップ３：サウンドデータの読込
        If proc_fl Then
            cTitle.SetProgressText("サウンドデータ読み込み")
            Dim setkey As New SoundLoader()
            proc_fl = setkey.LoadSounds()
            ' Runs after the settings are loaded or given defaults, so a first launch gives both
            ' volumes 50.
            Globals.Sounds.Volume = CInt(Globals.Settings("bgm"))
            Globals.Sounds.DefaultVolume = CInt(Globals.Settings("se"))
        End If
        'ステップ４：画面構築
        If proc_fl Then
            Globals.IsReady = False
            cTitle.SetProgressText("画面構築")
            If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, Now.ToString("yyyy\/MM\/dd HH\:mm\:ss") & " Start")
            If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Main")
            cMain = New KingdomScreen(Me)
            If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Tech")
            cTech = New TechTreePanel(Me)
            If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "SaveLoad")
            cSaveLoad = New SaveMenu(Me)
            If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Opening")
            cOpening = New IntroScreen(Me)
            If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "LoadHeader")
            Globals.BuildTableLayouts()

            If Globals.IsReady Then Me.Text &= " DEBUGMODE"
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

    Private Sub cTitle_StartRequested() Handles cTitle.StartRequested

        ' A new game advances the world, resets party and economy state, starts the bgm and plays
        ' the opening; the map is built only once the movie ends (see cOpening_MovieFinished).
        Globals.World.AdvanceTurn()
        Globals.Party.ResetGame()
        Globals.Economy.ResetState()
        Globals.Sounds.Play("bgm")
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
        Globals.Sounds.StopPlaying()
    End Sub

    Private Sub cMain_TurnBegan() Handles cMain.TurnBegan

        ' Disabling the minimize box together with blocking close keeps the window in place while
        ' a turn is being processed.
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

    Private Sub cSaveLoad_LoadCompleted() Handles cSaveLoad.LoadCompleted

        ' A loaded game rebuilds the map before the refresh, in the same order used after the
        ' opening movie.
        cMain.GenerateMap()
        Globals.Sounds.Play("bgm")
        cMain.RefreshDisplay()

    End Sub

    Private Sub cSaveLoad_SaveConfirmed() Handles cSaveLoad.SaveConfirmed
        cTitle.ShowMenu()
        Globals.Sounds.StopPlaying()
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
