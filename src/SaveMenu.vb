''' <summary>
''' Presents twenty save slots on a full-window backdrop and saves or loads the game through them.
''' OpenMode stores the Mode string, which decides the command caption and whether the back button
''' works, then refreshes the slot list and shows the screen. Selecting a row enables the command,
''' and the command asks for confirmation before writing or reading a slot file. Each slot file
''' holds a 150-byte Unicode status header, read by ListSaveSlots for the list, followed by the
''' encoded economy, world and party state that LoadData restores. Outcomes are reported through the
''' SaveConfirmed, Cancelled and LoadCompleted events.
''' </summary>
Public Class SaveMenu
Sub New(ByVal FM As Form)
    Dim Backdrop As Bitmap
    Dim Gr As Graphics

    If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Disp作成")
    Disp = New PictureBox
    If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "BitMap作成")
    ' Unlike the intro, this backdrop is sized to the host form, and the landscape image is copied
    ' from its top-left corner at that size.
    Backdrop = New Bitmap(FM.Width, FM.Height)
    If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Graphics作成")
    Gr = Graphics.FromImage(Backdrop)
    If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "画像Draw")
    Gr.DrawImage(Globals.Images.GetImage("base王国風景画像"), 0, 0, New Rectangle(0, 0, Backdrop.Width, Backdrop.Height), GraphicsUnit.Pixel)
    Gr.Dispose()

    With Disp
        .Location = New Point(0, 0)
        .Size = New Size(FM.Width, FM.Height)
        .Image = Backdrop
        .Enabled = False
        .Visible = True
    End With

    If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Disp登録")
    FM.Controls.Add(Disp)


    If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "コントロール作成(List)")
    ' MaxDisplayRows is 21, one more than the 20 slots ListSaveSlots loads.
    cList = New GraphicalGrid(New Point(50, 50), Disp.Image)
    With cList
        .CheckMode = False
        .MaxDisplayRows = 21
        .SetScrollBarImage(Globals.Images.GetImage("スクロール"))
    End With
    If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "List登録")
    Disp.Controls.Add(cList)

    cBack = New GraphicalLabel(New Point(850, 550), New Size(150, 25))
    With cBack
        .FontSize = 14
        .SetImage(Disp.Image)
        .Caption = "戻る"
    End With
    If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Back登録")
    Disp.Controls.Add(cBack)

    cTitle = New GraphicalLabel(New Point(50, 550), New Size(150, 25))
    With cTitle
        .FontSize = 14
        .SetImage(Disp.Image)
        .Caption = "タイトルへ"
    End With
    If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Title登録")
    Disp.Controls.Add(cTitle)

    ' OpenMode sets its caption later and leaves it inactive until a slot is selected.
    cCmd = New GraphicalLabel(New Point(425, 550), New Size(200, 25))
    With cCmd
        .FontSize = 14
        .SetImage(Disp.Image)
    End With
    If Globals.IsReady Then Globals.Files.AppendLine(Globals.LogPath, "Cmd登録")
    Disp.Controls.Add(cCmd)
End Sub

#Region "ステータス変数"
    Private WithEvents Disp As PictureBox
    Private WithEvents cList As GraphicalGrid
    Private WithEvents cTitle As GraphicalLabel
    Private WithEvents cBack As GraphicalLabel
    Private WithEvents cCmd As GraphicalLabel

    ''' <summary>
    ''' Holds the OpenMode argument. Only "save" makes the command save; "load", "title" and every
    ''' other value make it load.
    ''' </summary>
    Private Mode As String = ""
    ''' <summary>
    ''' One-based slot number of the selected row, or 0 when no usable row is selected.
    ''' </summary>
    Private SelectNum As Integer

    Public Delegate Sub SaveCallback()
    Public Delegate Sub CancelCallback()
    Public Delegate Sub LoadCallback()

    Public Event SaveConfirmed As SaveCallback
    Public Event Cancelled As CancelCallback
    Public Event LoadCompleted As LoadCallback
#End Region


#Region "イベント処理"
    ''' <summary>
    ''' Call this each time before the menu is shown: it resets the command to inactive and rebuilds
    ''' the list from the files on disk. In "title" mode the back button is inactive, so the only
    ''' ways out are loading or the title button.
    ''' </summary>
    Public Sub OpenMode(ByVal Parm As String)
        Mode = Parm
        If Mode = "title" Then
            cBack.IsActive = False
            cCmd.Caption = "ロード"
        Else
            cBack.IsActive = True
            If Mode = "load" Then
                cCmd.Caption = "ロード"
            Else
                cCmd.Caption = "セーブ"
            End If
        End If

        ListSaveSlots()
        cCmd.IsActive = False
        Disp.Enabled = True
        Disp.Visible = True
        Disp.BringToFront()
    End Sub

    Private Function Confirm(ByVal Str As String, Optional ByVal OnlyMessage As Boolean = False) As Boolean
        Dim EscImg As Bitmap
        Dim BackImg As Bitmap
        Dim FW As MessageForm
        Dim Gr As Graphics
        Dim Style As Integer

        Style = CInt(Globals.Settings("messageform"))
        EscImg = New Bitmap(480, 320)
        Gr = Graphics.FromImage(EscImg)
        ' Same dialog construction as IntroScreen's Confirm: a Style outside 1 to 5 darkens the
        ' backdrop region under the dialog, otherwise a stock image is drawn.
        If Style < 1 OrElse Style > 5 Then
            BackImg = Helpers.CaptureControl(Disp)
            Helpers.ApplyAlphaMatrix(BackImg, EscImg, New Point(288, 137), New Size(480, 320), Color.Black, 50)
            Helpers.DrawBorder(Gr, EscImg.Width, EscImg.Height, 1, Color.Gold)
            BackImg.Dispose()
        Else
            Gr.DrawImage(Globals.Images.GetImage("メッセージ画面" & Style), 0, 0, New Rectangle(0, 0, 480, 320), GraphicsUnit.Pixel)
        End If
        Gr.Dispose()

        FW = New MessageForm(New Point(288 + Disp.PointToScreen(Disp.Bounds.Location).X, 137 + Disp.PointToScreen(Disp.Bounds.Location).Y), EscImg, "はい", "いいえ")
        FW.ShowTextInput(Str, OnlyMessage, False, 10)
        If FW.ShowDialog = Windows.Forms.DialogResult.OK Then
            Confirm = True
        Else
            Confirm = False
        End If

        FW.Dispose()
        EscImg.Dispose()
    End Function

    ''' <summary>
    ''' Disp is disabled before Cancelled is raised and is not re-enabled here, so the menu ignores
    ''' input once the handler takes over.
    ''' </summary>
    Private Sub BtnBackEvent() Handles cBack.LeftClicked
        Disp.Enabled = False
        RaiseEvent Cancelled()
    End Sub

    Private Sub BtnTitleClickEvent() Handles cTitle.LeftClicked
        ' Only after the message-only dialog returns OK does the menu disable itself and raise
        ' SaveConfirmed.
        If Confirm("", True) Then
            Disp.Enabled = False
            RaiseEvent SaveConfirmed()
        End If
    End Sub

    Private Sub SelectThis(ByVal Index As Integer, ByVal Tag As Integer) Handles cList.RowSelected
        ' Rows map to slots in order because ListSaveSlots adds slots 1 to 20 with sorting off, so
        ' row Index is slot Index + 1; row 0, for example, is slot 1. When loading, a row showing
        ' No DATA cannot be chosen, whether its file is missing or its header is unreadable. When
        ' saving, any checked row can be chosen.
        If cList.IsRowChecked(Index) Then
            If Mode = "load" OrElse Mode = "title" Then
                If cList(Index, 2) <> "No DATA" Then
                    SelectNum = Index + 1
                    cCmd.IsActive = True
                Else
                    SelectNum = 0
                    cCmd.IsActive = False
                End If
            Else
                SelectNum = Index + 1
                cCmd.IsActive = True
            End If
        Else
            SelectNum = 0
            cCmd.IsActive = False
        End If
    End Sub

    Private Sub cList_SoundRequested(ByVal Str As String) Handles cList.SoundRequested
        Globals.Sounds.Play(Str)
    End Sub

    Private Sub cBack_SoundRequested(ByVal Str As String) Handles cBack.SoundRequested
        Globals.Sounds.Play(Str)
    End Sub

    Private Sub cTitle_SoundRequested(ByVal Str As String) Handles cTitle.SoundRequested
        Globals.Sounds.Play(Str)
    End Sub

    Private Sub BtnCommand() Handles cCmd.LeftClicked
        ' Disp stays disabled while the dialog is open. After a save the list is rebuilt so the
        ' new header appears. A successful load leaves Disp disabled and hands over through
        ' LoadCompleted, while declining re-enables it.
        Disp.Enabled = False
        If Mode = "save" Then
            If Confirm(SelectNum & "番にデータを記録します", True) Then
                SaveData(SelectNum)
                ListSaveSlots()
            End If
            Disp.Enabled = True
        Else
            If Confirm(SelectNum & "番のデータを読み込みます", True) Then
                LoadData(SelectNum)
                RaiseEvent LoadCompleted()
            Else
                Disp.Enabled = True
            End If
        End If
    End Sub
#End Region

#Region "処理"
    ''' <summary>
    ''' Writes slot 20, the last listed slot, so an automatic save overwrites whatever was stored
    ''' there.
    ''' </summary>
    Public Sub SaveAutoSlot()
        SaveData(20)
    End Sub

    Private Sub SaveData(ByVal Index As Integer)
        Dim Str As String()
        Dim Bin() As Byte
        Dim Bin2() As Byte
        Dim NameBin() As Byte
        Dim Bin3() As Byte
        Dim Line As String
        ' Slot N lives in letk2_N.sav in the Save folder beside the executable; ListSaveSlots and
        ' LoadData build the same path.
        Dim FilePath As String = Application.StartupPath & "\Save\letk2_" & Index & ".sav"

        ' The status report becomes the header, which ListSaveSlots later splits on backslashes
        ' into eight fields.
        NameBin = System.Text.Encoding.Unicode.GetBytes(Globals.Economy.BuildStatusReport())

        ' The three state strings are joined with commas. LoadData accepts the file only if
        ' splitting on commas gives exactly three parts, so none of the three strings may contain
        ' a comma.
        Str = {Globals.Economy.ToSaveString(), Globals.World.SaveGameState(), Globals.Party.SaveState()}
        Line = String.Join(",", Str)
        Bin2 = System.Text.Encoding.Unicode.GetBytes(Line)

        Bin3 = Helpers.EncodeBytes(Bin2, Globals.AppTitle)
        ' Bin gets 151 + UBound(Bin3) elements, which is 150 header bytes plus the encoded
        ' payload. A 400-byte payload gives a 550-byte file, and any header bytes the report does
        ' not fill stay zero.
        ReDim Bin(150 + UBound(Bin3))
        Helpers.MoveMemory(Bin(0), NameBin(0), NameBin.Length)
        Helpers.MoveMemory(Bin(150), Bin3(0), UBound(Bin3) + 1)

        Globals.Files.CreateFolder(FilePath)
        Globals.Files.WriteFile(FilePath, Bin)
    End Sub

    Private Sub LoadData(ByVal Index As Integer)
        Dim Bin() As Byte
        Dim Str As String()
        Dim Bin2() As Byte
        Dim Bin3() As Byte
        Dim Text As String
        Dim FilePath As String = Application.StartupPath & "\Save\letk2_" & Index & ".sav"

        Bin = Globals.Files.ReadAllBytes(FilePath)

        ' Bin2 gets Bin.Length - 150 elements, everything after the header. A 550-byte file yields
        ' 400 bytes, which are decoded with the same Globals.AppTitle key used when saving.
        ReDim Bin2(Bin.Length - 151)
        Helpers.MoveMemory(Bin2(0), Bin(150), Bin.Length - 150)

        Bin3 = Helpers.DecodeBytes(Bin2, Globals.AppTitle)

        Text = System.Text.Encoding.Unicode.GetString(Bin3)
        Str = Text.Split(","c)
        ' If the text does not split into exactly three parts, nothing is restored and the current
        ' state is left as it is; BtnCommand still raises LoadCompleted afterwards.
        If UBound(Str) = 2 Then
            Globals.Economy.LoadSaveString(Str(0))
            Globals.World.LoadGameState(Str(1))
            Globals.Party.LoadState(Str(2))
        End If
    End Sub
#End Region

    Private Sub ListSaveSlots()
        Dim Rec As Helpers.SortRecord
        Dim MyList As New ArrayList
        Dim PathSTR As String
        Dim Ind As Integer = 1
        Dim Bin As Byte()
        Dim Str As String()

        ' Slots 1 to 20 are scanned in order, producing one record per slot whether or not its
        ' file exists.
        Do
            PathSTR = Application.StartupPath & "\Save\letk2_" & Ind & ".sav"

            Rec = New Helpers.SortRecord(8)
            With Rec
                .SetCell(0, 0)
                .SetCell(1, Ind)
                If Globals.Files.FileExists(PathSTR) Then
                    ' Only the 150-byte header is read; it is decoded as UTF-16 and split on
                    ' backslashes.
                    Bin = Globals.Files.ReadBytesRange(PathSTR, 150)
                    Str = System.Text.Encoding.Unicode.GetString(Bin, 0, Bin.Length).Split("\"c)
                    If UBound(Str) = 7 Then
                        ' Field 0 is a month count. Because & binds last, a value of 25 gives 1 +
                        ' 25 \ 12 = 3 and 1 + 25 Mod 12 = 2, shown as 3年2月. Field 6 is formatted
                        ' by Helpers.FormatDuration, and field 7 is not shown.
                        .SetCell(2, 1 + CLng(Str(0)) \ 12 & "年" & 1 + CLng(Str(0)) Mod 12 & "月")
                        .SetCell(3, Str(1))
                        .SetCell(4, Str(2))
                        .SetCell(5, Str(3))
                        .SetCell(6, Str(4))
                        .SetCell(7, Str(5))
                        .SetCell(8, Helpers.FormatDuration(Str(6)))
                    Else
                        ' A header without exactly eight fields is listed as No DATA, which blocks
                        ' loading, and the split's upper bound is placed in the last column.
                        .SetCell(2, "No DATA")
                        .SetCell(7, "SaveData Error")
                        .SetCell(8, CStr(UBound(Str)))
                    End If
                Else
                    .SetCell(2, "No DATA")
                End If
            End With
            MyList.Add(Rec)
            Ind += 1
        Loop Until Ind > 20

        With cList
            ' Sorting stays off so that row order matches slot number, which SelectThis relies on.
            .SortEnabled = False
            .LoadData(Globals.Table.FindHeaders("ゲームデータ"), MyList)
        End With
    End Sub
End Class
