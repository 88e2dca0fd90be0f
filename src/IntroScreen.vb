' Shows the opening story over a kingdom landscape backdrop. The constructor adds a hidden,
' disabled PictureBox to the main window and gives it a text-animation control as a child, and
' both are handed the same backdrop bitmap. Play reveals the backdrop and waits on a message-only
' confirmation dialog. On OK it animates the story text, and in every case it then raises
' MovieFinished and hides everything. Each construction step writes a progress line to the log
' when Globals.IsReady is set.
Partial Public Class IntroScreen
    Public Delegate Sub MovieEndCallback()

    ''' <summary>
    ''' Raised once at the end of every Play call, whether or not the dialog was accepted and the
    ''' text animated.
    ''' </summary>
    Public Event MovieFinished As MovieEndCallback

    Private WithEvents cMovie As GraphicalMovieControl
    Private WithEvents Disp As PictureBox

    Public Sub New(ByVal FM As MainWindow)
        Dim Backdrop As Bitmap
        Dim Gr As Graphics

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "BitMap作成")
        ' The backdrop is fixed at 1056×594 and the source image is copied from its top-left
        ' corner at that size, whatever the window's own size.
        Backdrop = New Bitmap(1056, 594)
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "BitMapのResolution処理")
        Backdrop.SetResolution(96.012F, 96.012F)

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Graphics作成")
        Gr = Graphics.FromImage(Backdrop)
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "画像をDraw")
        Gr.DrawImage(Globals.Images.GetImage("base王国風景画像"), 0, 0, New Rectangle(0, 0, 1056, 594), GraphicsUnit.Pixel)
        Gr.Dispose()

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Disp作成")
        Disp = New PictureBox
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(1056, 594)
            .Image = Backdrop
            ' Kept hidden and disabled until Play, so after construction the intro neither shows
            ' nor takes input.
            .Visible = False
            .Enabled = False
        End With

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Disp登録")
        FM.Controls.Add(Disp)

        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール作成(Movie)")
        cMovie = New GraphicalMovieControl(New Point(178, 37), New Size(700, 500))
        With cMovie
            .FontSize = 12
            .IsBold = True
            .PenWidth = 0
            .Level = 0
            ' The movie control is handed the same bitmap object that Disp displays.
            .SetImage(Disp.Image)
            .Visible = True
        End With
        If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Movie登録")
        ' Adding cMovie to Disp rather than the form makes its (178,37) position relative to the
        ' backdrop, which centres the 700-wide area horizontally: 178 + 700 + 178 = 1056.
        Disp.Controls.Add(cMovie)

        AddHandler Disp.Click, AddressOf DispClick
    End Sub

    ' The backdrop takes clicks only while Play runs; only a click on the text itself ends it early.
    Private Sub DispClick(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub StartMovie()
        Dim Str As String

        ' Lines are joined with vbNewLine and blank lines separate the paragraphs. The inline
        ' <color=#rrggbb>…</color> spans are passed to AnimateText unchanged.
        Str = "世界は二つの驚きを同時に知った" & vbNewLine
        Str &= "一つは、内乱によって行方知れずとなった、王国の王子が生きていたこと" & vbNewLine
        Str &= "一つは、その王子が、<color=#00ffff>『未開の地』</color>で建国をしたこと" & vbNewLine
        Str &= "王子は、建国した<color=#ffd700>『ロンデール王国』</color>の国王として、新たな国づくりを開始した" & vbNewLine
        Str &= "" & vbNewLine
        Str &= "<color=#00ffff>『未開の地』</color>はモンスターが多く、かつての王国も支配できずにいた地" & vbNewLine
        Str &= "見晴らしが良く、モンスターの襲撃に備えられる場所を『王都ロンデリア』とし、" & vbNewLine
        Str &= "わずかな国民とともに、かろうじて街といえるものを建設した" & vbNewLine
        Str &= "" & vbNewLine
        Str &= "内乱で世界屈指だった王国の技術は全て失われ、" & vbNewLine
        Str &= "資金も食料も資源もなく、把握できている領土は王都の周辺だけ" & vbNewLine
        Str &= "国民をモンスターの襲撃から守るため、探索に出せるユニットはたった一騎" & vbNewLine
        Str &= "" & vbNewLine
        Str &= "そんな危機的な状況から脱出できるかは、国王であるあなたの手腕にかかっている"
        cMovie.Visible = True
        cMovie.AnimateText(Str, 100, 2000)
    End Sub

    Private Function Confirm(ByVal Str As String, Optional ByVal OnlyMessage As Boolean = False) As Boolean
        Dim EscImg As Bitmap
        Dim BackImg As Bitmap
        Dim FW As MessageForm
        Dim Gr As Graphics
        Dim Style As Integer

        ' A Style outside 1 to 5, for example 0, darkens the 480×320 region of the backdrop at
        ' (288,137) and frames it in gold. A Style from 1 to 5 picks the stock image named メッセージ画面
        ' followed by that digit.
        Style = CInt(Globals.Settings("messageform"))
        EscImg = New Bitmap(480, 320)
        Gr = Graphics.FromImage(EscImg)
        If Style < 1 OrElse Style > 5 Then
            BackImg = Helpers.CaptureControl(Disp)
            Helpers.ApplyAlphaMatrix(BackImg, EscImg, New Point(288, 137), New Size(480, 320), Color.Black, 50)
            Helpers.DrawBorder(Gr, EscImg.Width, EscImg.Height, 1, Color.Gold)
            BackImg.Dispose()
        Else
            Gr.DrawImage(Globals.Images.GetImage("メッセージ画面" & Style), 0, 0, New Rectangle(0, 0, 480, 320), GraphicsUnit.Pixel)
        End If
        Gr.Dispose()

        ' Disp sits at (0,0), so PointToScreen gives Disp's top-left on screen. The dialog
        ' therefore opens at the same (288,137) offset the captured region came from.
        FW = New MessageForm(New Point(288 + Disp.PointToScreen(Disp.Bounds.Location).X, 137 + Disp.PointToScreen(Disp.Bounds.Location).Y), EscImg, "はい", "いいえ")
        FW.ShowTextInput(Str, OnlyMessage, False, 10)
        ' Only DialogResult.OK counts as acceptance; closing the dialog any other way returns
        ' False.
        If FW.ShowDialog = Windows.Forms.DialogResult.OK Then
            Confirm = True
        Else
            Confirm = False
        End If

        FW.Dispose()
        EscImg.Dispose()
    End Function

    Public Sub Play()
        Disp.Enabled = True
        Disp.Visible = True
        Disp.BringToFront()
        ' The empty, message-only dialog acts as a start gate. Declining skips the animation but
        ' still ends the intro through the same steps below.
        If Confirm("", True) Then
            ' Pending window messages are processed so the dismissed dialog is cleared from the
            ' screen before the animation starts.
            Application.DoEvents()
            StartMovie()
        End If
        Disp.Enabled = False
        ' Handlers run while the backdrop is still visible; Disp and cMovie are hidden only after
        ' they return.
        RaiseEvent MovieFinished()
        Disp.Visible = False
        cMovie.Visible = False
    End Sub
End Class
