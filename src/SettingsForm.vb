' Builds a settings dialog on top of MessageDialog, with two volume sliders, a sound-test label,
' six message-window choices and two pairs of on/off choices for battle display and autosave. The
' constructor draws the labels onto Display.Image, creates each control, adds it to
' Display.Controls and sets its starting state from the string values in Globals.Settings. While
' the dialog is open, the volume handlers apply each slider value to Globals.Sounds at once. The
' button handlers keep each group down to one flagged choice, using LowerHalfImage as the checked
' flag. Closed_Event reads those flags and the slider values back into Globals.Settings when
' Confirmed is raised.
Partial Public Class SettingsForm
    Inherits MessageDialog

    ''' <summary>
    ''' 閉じるボタンを押下時
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Closed_Event() Handles MyBase.Confirmed
        ' This runs on Confirmed. The volumes were already sent to Sounds while the sliders
        ' moved, so this step only stores them in Settings. Every value is stored as a string,
        ' and the constructor reads it back with CInt or CBool.
        With Globals.Settings
            ' The slider values are stored here even though Sounds already holds them, so that the
            ' next SettingsForm starts its sliders at the same positions through csPaint.
            .Item("bgm") = CStr(cBGM.Value)
            .Item("se") = CStr(cSE.Value)
            ' WhatMessageform turns the six flags into one number from 1 to 6, which the
            ' constructor's Select Case maps back to a button.
            .Item("messageform") = CStr(WhatMessageform())
            ' The stored value is True only when cBattle1 is flagged. If neither battle button is
            ' flagged, "False" is stored, and the next dialog then checks cBattle2.
            If cBattle1.LowerHalfImage Then .Item("battleshow") = CStr(True) Else .Item("battleshow") = CStr(False)
            If cAutoSave1.LowerHalfImage Then .Item("autosave") = CStr(True) Else .Item("autosave") = CStr(False)
        End With
    End Sub

    ''' <summary>
    ''' メッセージ窓（無地）が押された時
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MessageShow1() Handles cMSG1.Pressed
        cMSG_Allcheck(1)
    End Sub

    ''' <summary>
    ''' メッセージ窓（柄物）が押された時
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MessageShow2() Handles cMSG2.Pressed
        cMSG_Allcheck(2)
    End Sub

    ''' <summary>
    ''' メッセージ窓（キルト）が押された時
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MessageShow3() Handles cMSG3.Pressed
        cMSG_Allcheck(3)
    End Sub

    ''' <summary>
    ''' メッセージ窓（木目）が押された時
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MessageShow4() Handles cMSG4.Pressed
        cMSG_Allcheck(4)
    End Sub

    ''' <summary>
    ''' メッセージ窓（アート）が押された時
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MessageShow5() Handles cMSG5.Pressed
        cMSG_Allcheck(5)
    End Sub

    ''' <summary>
    ''' メッセージ窓（半透明）が押された時
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MessageShow6() Handles cMSG6.Pressed
        cMSG_Allcheck(6)
    End Sub

    ''' <summary>
    ''' メッセージ窓の種類の設定ボタンを押下したとき
    ''' </summary>
    ''' <param name="result">押されたボタンの番号</param>
    ''' <remarks></remarks>
    Private Sub cMSG_Allcheck(ByVal result As Integer)
        ' Every flag is cleared first so that exactly one button ends up checked, whichever was
        ' checked before.
        cMSG1.LowerHalfImage = False
        cMSG2.LowerHalfImage = False
        cMSG3.LowerHalfImage = False
        cMSG4.LowerHalfImage = False
        cMSG5.LowerHalfImage = False
        cMSG6.LowerHalfImage = False

        ' Any number outside 1 to 5 falls to Case Else, so cMSG_Allcheck(0) or cMSG_Allcheck(7)
        ' both check cMSG6.
        Select Case result
            Case 1
                cMSG1.LowerHalfImage = True
            Case 2
                cMSG2.LowerHalfImage = True
            Case 3
                cMSG3.LowerHalfImage = True
            Case 4
                cMSG4.LowerHalfImage = True
            Case 5
                cMSG5.LowerHalfImage = True
            Case Else
                cMSG6.LowerHalfImage = True
        End Select
    End Sub

    ''' <summary>
    ''' 現在選択されているメッセージ画面の種類を返す
    ''' </summary>
    ''' <returns>メッセージ画面の種類</returns>
    ''' <remarks></remarks>
    Private Function WhatMessageform() As Integer
        ' The starting 1 is always overwritten. The chain takes the first flagged button in order
        ' 1 to 5, and it returns 6 when none of cMSG1 to cMSG5 is flagged, even if cMSG6 is not
        ' flagged either.
        Dim ans As Integer = 1
        If cMSG1.LowerHalfImage Then
            ans = 1
        ElseIf cMSG2.LowerHalfImage Then
            ans = 2
        ElseIf cMSG3.LowerHalfImage Then
            ans = 3
        ElseIf cMSG4.LowerHalfImage Then
            ans = 4
        ElseIf cMSG5.LowerHalfImage Then
            ans = 5
        Else
            ans = 6
        End If
        Return ans
    End Function

    ''' <summary>
    ''' 音量変更用スクロールバーの値が変わったとき（bgm)
    ''' </summary>
    ''' <param name="P_cCnt">現在の値を返す変数</param>
    ''' <param name="P_cChange">値が変わったかを返す変数(true:変わった、false:変わっていない)</param>
    ''' <remarks></remarks>
    Private Sub cBGMChange(ByRef P_cCnt As Integer, ByRef P_cChange As Boolean) Handles cBGM.ValueChanging
        ' The number is drawn right-aligned in a 50 by 20 box at x 300, so it sits just past the
        ' slider's right end (50 + 250) on the same row at y 80. Refresh makes it redraw on every
        ' step of a drag.
        DrawText(CStr(P_cCnt), 300, 80, 50, 20, Color.White, StringAlignment.Far, StringAlignment.Center, True)
        Display.Refresh()
        'サウンドデバイスインスタンスのボリュームを変更
        Globals.Sounds.Volume = P_cCnt
    End Sub

    ''' <summary>
    ''' 音量変更用スクロールバーの値が変わったとき（se)
    ''' </summary>
    ''' <param name="P_cCnt">現在の値を返す変数</param>
    ''' <param name="P_cChange">値が変わったかを返す変数(true:変わった、false:変わっていない)</param>
    ''' <remarks></remarks>
    Private Sub cSEChange(ByRef P_cCnt As Integer, ByRef P_cChange As Boolean) Handles cSE.ValueChanging
        ' This is the same pattern as BGM, on the SE row at y 150. Changing the SE volume here
        ' means the ♪ test button plays at the unconfirmed value.
        DrawText(CStr(P_cCnt), 300, 150, 50, 20, Color.White, StringAlignment.Far, StringAlignment.Center, True)
        Display.Refresh()
        'サウンドデバイスインスタンスのボリュームを変更
        Globals.Sounds.DefaultVolume = P_cCnt
    End Sub


    ''' <summary>
    ''' 戦闘画面の設定（見ない）を押した時
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub cBattle_Click2() Handles cBattle2.Pressed
        ' This handler only clears the opposite choice. Nothing here sets cBattle2's own flag.
        cBattle1.LowerHalfImage = False
    End Sub

    ''' <summary>
    ''' 戦闘画面の設定（見る）を押した時
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub cBattle_Click1() Handles cBattle1.Pressed
        ' This is the mirror of cBattle_Click2: pressing 見る clears 見ない so that the two never both
        ' stay checked.
        cBattle2.LowerHalfImage = False
    End Sub

    ''' <summary>
    ''' 効果音確認ボタンが押された時
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub cPlay_Click() Handles cPlay.LeftClicked
        ' The sound plays at whatever DefaultVolume cSEChange last set, so the user can judge the
        ' SE slider before confirming.
        Globals.Sounds.Play("coin")
    End Sub


    ''' <summary>
    ''' オートセーブの設定（する）を押した時
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub cAutoSave_Click1()
        ' This has no Handles clause. It is tied to cAutoSave1.Pressed by the AddHandler call at
        ' the end of the constructor.
        cAutoSave2.LowerHalfImage = False
    End Sub

    ''' <summary>
    ''' オートセーブの設定（しない）を押した時
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub cAutoSave_Click2() Handles cAutoSave2.Pressed
        cAutoSave1.LowerHalfImage = False
    End Sub


    ''' <summary>
    ''' 画面クリックイベント(クリックイベント無し)
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Form_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Display.Click
    End Sub


    ''' <summary>
    ''' コンストラクタ(初期化イベント)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal p_cnLocation As Point, ByVal p_cnSize As Size, Optional ByVal p_cnText As String = "閉じる")
        ' The base dialog is built first, because everything below draws into its Display.Image
        ' and adds controls to Display.
        MyBase.New(p_cnLocation, p_cnSize, p_cnText)

        Me.OkEnabled = True


        Dim pos_x As Integer
        Dim w As Integer
        Dim pos_plus_x As Integer


        'ラベル[BGM]を描画する
        Call DrawText("BGM", 50, 50, 100, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)

        'BGM操作用スクロールバーの設置
        cBGM = New GraphicalSlider(New Point(50, 80), New Size(250, 20))
        With cBGM
            .ShowThumbs = True
            .SetTrackImage(Globals.Images.GetImage("スクロール"))
            ' The starting position comes from the stored string. CInt throws if Settings holds a
            ' value that is not numeric.
            .csPaint(Display.Image, CInt(Globals.Settings("bgm")))
        End With
        Me.Display.Controls.Add(cBGM)

        'ラベル[SE]を描画する
        Call DrawText("SE", 50, 120, 100, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)

        'SE操作用スクロールバーの設置
        cSE = New GraphicalSlider(New Point(50, 150), New Size(250, 20))
        ' This is set up like cBGM, one row lower at y 150, starting from the "se" setting, with
        ' cSEChange handling its changes.
        With cSE
            .ShowThumbs = True
            .SetTrackImage(Globals.Images.GetImage("スクロール"))
            .csPaint(Display.Image, CInt(Globals.Settings("se")))
        End With
        Me.Display.Controls.Add(cSE)

        '効果音確認ボタン
        cPlay = New GraphicalLabel(New Point(350, 150), New Size(25, 25))
        With cPlay
            .FontSize = 14
            .Caption = "♪"
            .SetImage(Display.Image)
        End With
        Me.Display.Controls.Add(cPlay)


        ' Six buttons, each 60 wide with a 20 gap, are laid out left to right. pos_x runs 50, 130,
        ' 210, 290, 370, 450, so the last one ends at x 510.
        w = 60
        pos_x = 50
        pos_plus_x = 20

        '画面下部
        Call DrawText("メッセージ画面", 50, 200, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)


        'メッセージ画面
        cMSG1 = New GraphicalButton(New Point(pos_x, 230), New Size(w, 25), GraphicalButton.DisplayMode.Highlight)
        With cMSG1
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "無地", False, True)
        End With
        Me.Display.Controls.Add(cMSG1)

        pos_x = pos_x + w + pos_plus_x              'パラメータ変更
        cMSG2 = New GraphicalButton(New Point(pos_x, 230), New Size(w, 25), GraphicalButton.DisplayMode.Highlight)
        With cMSG2
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "柄物", False, True)
        End With
        Me.Display.Controls.Add(cMSG2)


        pos_x = pos_x + w + pos_plus_x              'パラメータ変更
        cMSG3 = New GraphicalButton(New Point(pos_x, 230), New Size(w, 25), GraphicalButton.DisplayMode.Highlight)
        With cMSG3
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "キルト", False, True)
        End With
        Me.Display.Controls.Add(cMSG3)

        pos_x = pos_x + w + pos_plus_x              'パラメータ変更
        cMSG4 = New GraphicalButton(New Point(pos_x, 230), New Size(w, 25), GraphicalButton.DisplayMode.Highlight)
        With cMSG4
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "木目", False, True)
        End With
        Me.Display.Controls.Add(cMSG4)

        pos_x = pos_x + w + pos_plus_x              'パラメータ変更
        cMSG5 = New GraphicalButton(New Point(pos_x, 230), New Size(w, 25), GraphicalButton.DisplayMode.Highlight)
        With cMSG5
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "アート", False, True)
        End With
        Me.Display.Controls.Add(cMSG5)

        pos_x = pos_x + w + pos_plus_x              'パラメータ変更
        cMSG6 = New GraphicalButton(New Point(pos_x, 230), New Size(w, 25), GraphicalButton.DisplayMode.Highlight)
        With cMSG6
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "半透明", False, True)
        End With
        Me.Display.Controls.Add(cMSG6)

        '初期フォームのチェックを入れる
        Select Case CInt(Globals.Settings("messageform"))
            Case 1
                cMSG1.LowerHalfImage = True
            Case 2
                cMSG2.LowerHalfImage = True
            Case 3
                cMSG3.LowerHalfImage = True
            Case 4
                cMSG4.LowerHalfImage = True
            Case 5
                cMSG5.LowerHalfImage = True
            Case Else
                cMSG6.LowerHalfImage = True
        End Select

        Call DrawText("戦闘", 50, 280, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)

        ' The battle pair uses the same 60 width and 80 step as the message row, at x 50 and 130.
        cBattle1 = New GraphicalButton(New Point(50, 310), New Size(w, 25), GraphicalButton.DisplayMode.Highlight)
        With cBattle1
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "見る", False, True)
        End With
        Me.Display.Controls.Add(cBattle1)


        cBattle2 = New GraphicalButton(New Point(130, 310), New Size(w, 25), GraphicalButton.DisplayMode.Highlight)
        With cBattle2
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "見ない", False, True)
        End With
        Me.Display.Controls.Add(cBattle2)
        ' CBool reads the "True" or "False" text that Closed_Event stores. Exactly one of the pair
        ' starts checked.
        If CBool(Globals.Settings("battleshow")) Then
            cBattle1.LowerHalfImage = True
        Else
            cBattle2.LowerHalfImage = True
        End If

        Call DrawText("オートセーブ", 50, 360, 200, 25, Color.White, StringAlignment.Near, StringAlignment.Center, True)

        ' The autosave pair repeats the battle layout 80 pixels lower, at y 390.
        cAutoSave1 = New GraphicalButton(New Point(50, 390), New Size(w, 25), GraphicalButton.DisplayMode.Highlight)
        With cAutoSave1
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "する", False, True)
        End With
        Me.Display.Controls.Add(cAutoSave1)


        cAutoSave2 = New GraphicalButton(New Point(130, 390), New Size(w, 25), GraphicalButton.DisplayMode.Highlight)
        With cAutoSave2
            .FontSize = 14
            .SetCaption(Display.Image, Globals.Images.GetImage("チェック"), "しない", False, True)
        End With
        Me.Display.Controls.Add(cAutoSave2)
        ' As with battle, only one of the two autosave buttons is flagged at the start.
        If CBool(Globals.Settings("autosave")) Then
            cAutoSave1.LowerHalfImage = True
        Else
            cAutoSave2.LowerHalfImage = True
        End If

        ' The handler is attached last, after the starting flags are set. Without this line,
        ' pressing する would leave しない checked.
        AddHandler cAutoSave1.Pressed, AddressOf cAutoSave_Click1
    End Sub

End Class
