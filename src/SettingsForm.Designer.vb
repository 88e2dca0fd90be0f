Partial Class SettingsForm

    ''' <summary>
    ''' BGM変更用のスクロールバー
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents cBGM As GraphicalSlider
    ''' <summary>
    ''' 効果音変更用のスクロールバー
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents cSE As GraphicalSlider
    ''' <summary>
    ''' メッセージ画面の種類選択用チェックボックス（無地）
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents cMSG1 As GraphicalButton
    ''' <summary>
    ''' メッセージ画面の種類選択用チェックボックス（柄物）
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents cMSG2 As GraphicalButton
    ''' <summary>
    ''' メッセージ画面の種類選択用チェックボックス（キルト）
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents cMSG3 As GraphicalButton
    ''' <summary>
    ''' メッセージ画面の種類選択用チェックボックス（木目）
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents cMSG4 As GraphicalButton
    ''' <summary>
    ''' メッセージ画面の種類選択用チェックボックス（アート）
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents cMSG5 As GraphicalButton
    ''' <summary>
    ''' メッセージ画面の種類選択用チェックボックス（半透明）
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents cMSG6 As GraphicalButton
    ''' <summary>
    ''' 戦闘アニメの設定用チェックボックス（見る）
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents cBattle1 As GraphicalButton
    ''' <summary>
    ''' 戦闘アニメの設定用チェックボックス（見ない）
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents cBattle2 As GraphicalButton
    ''' <summary>
    ''' 効果音確認ボタン
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents cPlay As GraphicalLabel
    ''' <summary>
    ''' オートセーブの設定（する）
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents cAutoSave1 As GraphicalButton
    ''' <summary>
    ''' オートセーブの設定（しない）
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents cAutoSave2 As GraphicalButton

    Private Sub InitializeComponent()
        CType(Me.Display, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'frmSetting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.ClientSize = New System.Drawing.Size(284, 262)
        Me.Name = "frmSetting"
        CType(Me.Display, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
