''' <summary>シミュレーション自体を定義するクラスです</summary>
Public Class SaveData
#Region "定数"

#End Region

#Region "変数"
    Private choiceRecords As Microsoft.VisualBasic.Collection
    Private iconRecords As Microsoft.VisualBasic.Collection

    Private populationCounter As Helpers.LongValueCodec
    Private fundsCounter As Helpers.LongValueCodec
    Private resourcesCounter As Helpers.LongValueCodec
    Private foodCounter As Helpers.LongValueCodec
    Private turnCounter As Helpers.LongValueCodec
    Private craftSlotCounter As Helpers.LongValueCodec
    Private buildSlotCounter As Helpers.LongValueCodec
    Private lastSaveTime As DateTime
    Private playClock As Helpers.ClockTime
    Private firstFlagValue As Boolean
    Private secondFlagValue As Boolean


#End Region

#Region "プロパティ"
    Public Property FirstFlag As Boolean
        Get
            Return firstFlagValue
        End Get
        Set(value As Boolean)
            firstFlagValue = value
        End Set
    End Property
    Public Property SecondFlag As Boolean
        Get
            Return secondFlagValue
        End Get
        Set(value As Boolean)
            secondFlagValue = value
        End Set
    End Property

#End Region

#Region "関数"
    ''' <summary>ターンごとの処理を受け持ちます</summary>
    Public Sub AdvanceTurn(food As Integer, resources As Integer, funds As Integer, allowMidGrowth As Boolean, allowLateGrowth As Boolean)
        ' Adds this turn's income to the counters before the growth check, so food gained this
        ' turn can already pay for a new inhabitant.
        foodCounter.AddValue(food)                     '食費の追加
        resourcesCounter.AddValue(resources)           '資材の追加
        fundsCounter.AddValue(funds)                   '資金の追加
        turnCounter.AddValue(1)                        '日付のカウントアップ

        '食料が人口に比べ一定以上になると人口が増える
        If (foodCounter.ReadValue >= GetLevelThreshold(populationCounter.ReadValue + 1)) Then
            Dim grow As Boolean = False
            ' Growth bands: below 15 the population grows whenever food suffices, from 15 to 29
            ' only with allowMidGrowth, and from 30 only with allowLateGrowth. At 20 with
            ' allowMidGrowth False, no branch sets grow.
            If populationCounter.ReadValue < 15 Then
                grow = True
            ElseIf populationCounter.ReadValue < 30 AndAlso allowMidGrowth Then
                grow = True
            ElseIf populationCounter.ReadValue >= 30 Then
                If allowLateGrowth Then
                    grow = True
                End If
            End If
            If grow Then
                populationCounter.AddValue(1)
                ' Passes the new population's own threshold to AdjustValue, the call that
                ' RemoveFood and TrySpendFunds use for removals. Example: population 1 with 25
                ' food; threshold(2) is 20, so population becomes 2 and 20 goes to AdjustValue.
                foodCounter.AdjustValue(GetLevelThreshold(populationCounter.ReadValue))
            End If
        End If
        '食料が必要量を上回ると、それを破棄する
        If foodCounter.ReadValue > GetLevelThreshold(populationCounter.ReadValue + 1) Then
            foodCounter.WriteValue(GetLevelThreshold(populationCounter.ReadValue + 1))
        End If

    End Sub
    ''' <summary>
    ''' 資金を消費します
    ''' </summary>
    ''' <param name="amount">資金の消費額（正の数を指定）</param>
    ''' <param name="reason">失敗した場合の理由</param>
    ''' <returns>成功したか失敗したか</returns>
    Public Function TrySpendFunds(amount As Integer, ByRef reason As String) As Boolean
        ' reason is cleared first, so a caller that reuses its variable sees an empty string on
        ' success.
        Dim succeeded As Boolean = True
        reason = ""
        ' The single-line Else covers both statements after it. On a shortage nothing is removed;
        ' with 50 funds, a request of 50 succeeds and one of 51 fails.
        If fundsCounter.ReadValue >= amount Then fundsCounter.AdjustValue(amount) Else succeeded = False : reason = "資金が足りません"
        Return succeeded
    End Function
    Public Function BuildStatusReport() As String
        ' Eight fields are joined with backslashes: turn, population, food, resources, funds,
        ' current time, elapsed span and assembly version. The field order differs from
        ' ToSaveString.
        Dim parts(7) As String

        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim ver As System.Version = asm.GetName.Version
        ' Numbers and the date become strings through implicit conversion, so the time text
        ' follows the current culture.
        parts(0) = turnCounter.ReadValue
        parts(1) = populationCounter.ReadValue
        parts(2) = foodCounter.ReadValue
        parts(3) = resourcesCounter.ReadValue
        parts(4) = fundsCounter.ReadValue
        parts(5) = Now
        ' The whole seconds between the last mark and now, formatted by the play clock. The
        ' constructor leaves lastSaveTime at the DateTime default, so before ResetState or
        ' LoadSaveString the span is measured from that default.
        parts(6) = playClock.FormatSeconds(DateDiff(DateInterval.Second, lastSaveTime, Now))
        parts(7) = ver.Major & "." & ver.Minor
        ' Moving the mark here makes each report cover only the time since the previous report,
        ' load or reset; two reports in a row give a near-zero span.
        lastSaveTime = Now
        Return Join(parts, "\")
    End Function
    Public Function ToSaveString() As String
        ' Ten slash-separated fields in this order; LoadSaveString reads them back by position, so
        ' the two lists must stay aligned when a counter is added.
        Dim parts(9) As String
        parts(0) = playClock.FormatTime
        parts(1) = populationCounter.ReadValue
        parts(2) = fundsCounter.ReadValue
        parts(3) = resourcesCounter.ReadValue
        parts(4) = foodCounter.ReadValue
        parts(5) = turnCounter.ReadValue
        parts(6) = craftSlotCounter.ReadValue
        parts(7) = buildSlotCounter.ReadValue
        ' Booleans become "True" or "False", which CBool in LoadSaveString parses back.
        parts(8) = firstFlagValue
        parts(9) = secondFlagValue
        Return Join(parts, "/")
    End Function
    Public Sub LoadSaveString(text As String)
        Dim fields As String() = text.Split("/"c)
        ' At least nine fields are required, and shorter text changes nothing. With nine fields
        ' everything but SecondFlag loads and SecondFlag keeps its current value; it is read only
        ' when there are exactly ten fields.
        If UBound(fields) >= 8 Then
            ' Loading restarts the elapsed-time mark that BuildStatusReport measures from.
            lastSaveTime = Now
            playClock.ParseTime(fields(0))
            ' Each string field goes straight to WriteValue and relies on implicit numeric
            ' conversion.
            populationCounter.WriteValue(fields(1))
            fundsCounter.WriteValue(fields(2))
            resourcesCounter.WriteValue(fields(3))
            foodCounter.WriteValue(fields(4))
            turnCounter.WriteValue(fields(5))
            craftSlotCounter.WriteValue(fields(6))
            buildSlotCounter.WriteValue(fields(7))
            firstFlagValue = CBool(fields(8))
            If UBound(fields) = 9 Then secondFlagValue = CBool(fields(9))
        End If
    End Sub
    ''' <summary>
    ''' 食料の必要量を算出します
    ''' </summary>
    ''' <param name="population">人口</param>
    Public Function GetLevelThreshold(population As Integer) As Integer
        ' Population 1 needs 0, 2 needs 20, 3 needs 80 and 10 needs 1620. The ^ operator yields a
        ' Double, which CInt turns back into an Integer.
        Return CInt((population - 1) ^ 2 * 20)
    End Function
#End Region

#Region "コンストラクタ"
    ''' <summary>
    ''' The same name is handed to every counter unchanged.
    ''' </summary>
    Public Sub New(name As String)
        choiceRecords = New Collection()
        iconRecords = New Collection()
        populationCounter = New Helpers.LongValueCodec(100, name, 1, "人口")
        fundsCounter = New Helpers.LongValueCodec(100, name, 0, "資金")
        resourcesCounter = New Helpers.LongValueCodec(100, name, 0, "資源")
        foodCounter = New Helpers.LongValueCodec(100, name, 0, "食料")
        ' Population and the three holdings get RangeLimit values; the turn and slot counters get
        ' none here.
        populationCounter.RangeLimit = 99
        fundsCounter.RangeLimit = 999999
        resourcesCounter.RangeLimit = 999999
        foodCounter.RangeLimit = 999999
        turnCounter = New Helpers.LongValueCodec(100, name, 0, "ターン")
        craftSlotCounter = New Helpers.LongValueCodec(100, name, 0, "作成枠")
        buildSlotCounter = New Helpers.LongValueCodec(100, name, 1, "建設枠")
        playClock = New Helpers.ClockTime()
    End Sub
#End Region

#Region "初期化関数"
    ''' <summary>
    ''' These starting values match those given in the constructor, and the play clock starts again
    ''' at 0:0:0. The loaded tables are left as they are.
    ''' </summary>
    Public Sub ResetState()
        populationCounter.WriteValue(1)
        fundsCounter.WriteValue(0)
        resourcesCounter.WriteValue(0)
        foodCounter.WriteValue(0)
        turnCounter.WriteValue(0)
        craftSlotCounter.WriteValue(0)
        buildSlotCounter.WriteValue(1)
        lastSaveTime = Now
        playClock = New Helpers.ClockTime()
        firstFlagValue = False
        secondFlagValue = False
    End Sub

#End Region
#Region "枠と保有量の増減"
    Public Sub AddCraftSlots()
        ' Each call grants two craft slots, whereas AddBuildSlots grants one.
        Me.craftSlotCounter.AddValue(2)
    End Sub
    Public Sub AddBuildSlots()
        Me.buildSlotCounter.AddValue(1)
    End Sub
#Region "総人口"
    Public Sub IncrementPopulation()
        Me.populationCounter.AddValue(1)
    End Sub
    Public Sub DecrementPopulation()
        ' Uses the same AdjustValue call as the removal methods, with no check here against going
        ' below one or against food thresholds.
        Me.populationCounter.AdjustValue(1)
    End Sub
#End Region
#Region "資源量"
    Public Sub AddResources(amount As Integer)
        Me.resourcesCounter.AddValue(amount)
    End Sub
    Public Sub RemoveResources(amount As Integer)
        Me.resourcesCounter.AdjustValue(amount)
    End Sub
#End Region
#Region "食料量"
    Public Sub AddFood(amount As Integer)
        Me.foodCounter.AddValue(amount)
    End Sub
    Public Sub RemoveFood(amount As Integer)
        Me.foodCounter.AdjustValue(amount)
    End Sub
#End Region
#Region "資金量"
    Public Sub AddFunds(amount As Integer)
        Me.fundsCounter.AddValue(amount)
    End Sub
    Public Sub RemoveFunds(amount As Integer)
        Me.fundsCounter.AdjustValue(amount)
    End Sub
#End Region
#End Region

#Region "参照プロパティ"
    ''' <summary>
    ''' グラフィカルに年を表すための数値をかえします
    ''' </summary>
    Public Function GetYear() As Integer
        ' The \ and Mod operators bind tighter than +, so turn 0 gives year 1 month 1, turn 11
        ' gives year 1 month 12, and turn 12 gives year 2 month 1.
        Return 1 + turnCounter.ReadValue \ 12
    End Function
    ''' <summary>
    ''' グラフィカルに月を表すための数値をかえします
    ''' </summary>
    Public Function GetMonth() As Integer
        Return 1 + turnCounter.ReadValue Mod 12
    End Function
    ''' <summary>
    ''' ゲーム上の時間を進めるための数値をかえします
    ''' </summary>
    Public Function GetTurn() As Integer
        Return CInt(turnCounter.ReadValue)
    End Function
    Public ReadOnly Property CraftSlots As Integer
        Get
            Return CInt(craftSlotCounter.ReadValue)
        End Get
    End Property
    Public ReadOnly Property BuildSlots As Integer
        Get
            Return CInt(buildSlotCounter.ReadValue)
        End Get
    End Property
#Region "保有量プロパティ"
    ''' <summary>
    '''        人口取得関数
    ''' </summary>
    Public ReadOnly Property Population As Integer
        Get
            Return CInt(populationCounter.ReadValue)
        End Get
    End Property
    ''' <summary>
    '''        資金取得関数
    ''' </summary>
    Public ReadOnly Property Funds As Integer
        Get
            Return CInt(fundsCounter.ReadValue)
        End Get
    End Property
    ''' <summary>
    '''        資源取得関数
    ''' </summary>
    Public ReadOnly Property Resources As Integer
        Get
            Return CInt(resourcesCounter.ReadValue)
        End Get
    End Property
    ''' <summary>
    '''          食料取得関数
    ''' </summary>
    Public ReadOnly Property Food As Integer
        Get
            Return CInt(foodCounter.ReadValue)
        End Get
    End Property
#End Region
#End Region
#Region "シミュレーションテキスト取得関数"
    ''' <summary>
    ''' Returns the caption of the first record whose Count and Total both match, or an empty string
    ''' when none does.
    ''' </summary>
    Public Function FindChoiceText(count As Integer, total As Integer) As String
        Dim text As String = ""
        For Each record As PairRecord In choiceRecords
            With record
                If .Count = count AndAlso .Total = total Then
                    text = .Caption
                    Exit For
                End If
            End With
        Next
        Return text
    End Function
#End Region
#Region "アイコン位置の取得"
    ''' <summary>
    ''' Matches on the record's Name and X and reports its Y as row and Z as column.
    ''' </summary>
    Public Function TryGetIconPosition(category As String, id As Integer, ByRef row As Integer, ByRef column As Integer) As Boolean
        Dim found As Boolean = False
        For Each record As TextRecord In iconRecords
            With record
                ' The first match wins. When nothing matches, row and column are left unchanged and the
                ' result is False.
                If .Name = category AndAlso .X = id Then
                    row = .Y
                    column = .Z
                    found = True
                    Exit For
                End If
            End With
        Next
        Return found
    End Function
#End Region
#Region "csv読込関連関数"
    ''' <summary>
    ''' シミュレーションに関連するcsvファイルの内容を読み込みます
    ''' </summary>
    ''' <param name="kind">読み込み用変数1</param>
    ''' <param name="text">読み込み用変数2</param>
    Public Sub LoadRecords(kind As Integer, ByRef text As String)
        ' Kind 12 loads the choice table and 13 the icon table; any other kind is ignored.
        ' Records are appended, so loading the same kind twice gives duplicates, and lookups keep
        ' returning the earlier one.
        Select Case kind
            Case 12
                LoadChoiceRecords(text)
            Case 13
                LoadIconRecords(text)
        End Select
    End Sub
    ''' <summary>アイコン位置表のcsvを読み込みます</summary>
    ''' <param name="text">読み込み情報</param>
    Private Sub LoadIconRecords(ByRef text As String)
        ' CRLF is folded to CR before the split on CR, so both CRLF and bare CR endings separate
        ' lines; text using bare LF arrives as a single line.
        Dim normalized As String = text.Replace(vbCrLf, vbCr)
        Dim lines() As String = normalized.Split(vbCr)
        Dim record As TextRecord
        For i = 1 To lines.Count
            ' Blank lines, including the one left by a trailing line break, are skipped; every
            ' other line becomes one record, appended in file order.
            If lines(i - 1) <> "" Then
                record = New TextRecord
                record.Parse(lines(i - 1))
                iconRecords.Add(record)
                record = Nothing
            End If
        Next
    End Sub
    ''' <summary>シミュレーションを読み込みます</summary>
    ''' <param name="text">読み込み情報</param>
    Private Sub LoadChoiceRecords(ByRef text As String)
        Dim normalized As String = text.Replace(vbCrLf, vbCr)
        Dim lines() As String = normalized.Split(vbCr)
        Dim record As PairRecord
        For i = 1 To lines.Count
            If lines(i - 1) <> "" Then
                record = New PairRecord
                ' Each non-blank line becomes one PairRecord, with the same line handling as
                ' LoadIconRecords.
                record.Parse(lines(i - 1))
                choiceRecords.Add(record)
                record = Nothing
            End If
        Next
    End Sub
#End Region

End Class

#Region "表示用クラス"
Partial Public Class TitleScreen
#Region "変数"
    ''' <summary>
    ''' The picture box is the parent of all three labels, and its Enabled state also decides
    ''' whether their clicks arrive, since a disabled WinForms container disables its children.
    ''' </summary>
    Private titlePicture As PictureBox
    ''' <summary>
    ''' WithEvents makes the Handles clauses below attach as soon as LoadTitleScreen assigns new
    ''' labels to these fields.
    ''' </summary>
    Private WithEvents lblStart As Label
    Private WithEvents lblContinue As Label
    Private WithEvents lblProgress As Label
#End Region

#Region "イベント"
    Public Event StartRequested As StartHandler
    Public Event ContinueRequested As ContinueHandler
    Private Sub lblStart_Click(sender As Object, e As EventArgs) Handles lblStart.Click
        RaiseEvent StartRequested()
        ' Disabling the picture box right after raising the event stops a second click from
        ' raising it again until ShowMenu re-enables it.
        Me.titlePicture.Enabled = False
    End Sub
    Private Sub lblStart_MouseEnter(sender As Object, e As EventArgs) Handles lblStart.MouseEnter
        ' Gold marks the hovered option; MouseLeave restores white.
        Me.lblStart.ForeColor = Color.Gold
    End Sub
    Private Sub lblStart_MouseLeave(sender As Object, e As EventArgs) Handles lblStart.MouseLeave
        Me.lblStart.ForeColor = Color.White
    End Sub
    Private Sub lblContinue_Click(sender As Object, e As EventArgs) Handles lblContinue.Click
        RaiseEvent ContinueRequested()
        Me.titlePicture.Enabled = False
    End Sub
    Private Sub lblContinue_MouseEnter(sender As Object, e As EventArgs) Handles lblContinue.MouseEnter
        Me.lblContinue.ForeColor = Color.Gold
    End Sub

    Private Sub lblContinue_MouseLeave(sender As Object, e As EventArgs) Handles lblContinue.MouseLeave
        Me.lblContinue.ForeColor = Color.White
    End Sub
#End Region

#Region "関数"

    ''' <summary>
    ''' Works only after LoadTitleScreen returned True, since these fields stay Nothing otherwise.
    ''' It switches from loading mode to the menu and enables the picture box so that clicks reach
    ''' the labels.
    ''' </summary>
    Public Sub ShowMenu()
        Me.lblStart.Visible = True
        Me.lblContinue.Visible = True
        Me.lblProgress.Visible = False
        Me.titlePicture.Enabled = True
        Me.titlePicture.BringToFront()
    End Sub
    Public Sub SetProgressText(text As String)
        Me.lblProgress.Text = text
        ' DoEvents lets the label repaint while long synchronous loading runs on the UI thread.
        Application.DoEvents()


    End Sub
    ''' <summary>画像を呼び込む関数です</summary>
    ''' <param name="target">表示対象</param>
    Public Function LoadTitleScreen(ByRef target As Form) As Boolean
        Dim result As Boolean
        ' The image file is looked up in the Data folder beside the executable.
        Dim path As String = Application.StartupPath & "\Data\title.yrt"
        If Globals.Files.FileExists(path) Then
            Dim data() As Byte = Globals.Files.ReadAllBytes(path)
            ' The whole file, from index 0 through its last byte, passes through
            ' Helpers.DecodeSegment before it becomes a bitmap.
            Dim image As Bitmap = Helpers.BytesToBitmap(Helpers.DecodeSegment(data, 0, data.Length - 1))
            ' The form's client area is sized to the image, and the picture box fills it from the
            ' origin.
            target.ClientSize = New Size(image.Width, image.Height)
            Me.titlePicture = New PictureBox
            With Me.titlePicture
                .Location = New Point(0, 0)
                .Size = New Size(image.Width, image.Height)
                .Image = image
                .Visible = True
                ' Starts disabled, so menu clicks are ignored until ShowMenu runs.
                .Enabled = False
            End With

            target.Controls.Add(Me.titlePicture)
            Me.titlePicture.BringToFront()
            result = True

            ' All three labels share this one font.
            Dim menuFont As New Font("MS UI Gothic", 16, FontStyle.Bold)
            Me.lblStart = New Label
            With Me.lblStart
                ' Label positions are fixed pixel coordinates and do not follow the image size.
                .Location = New Point(450, 300)
                .Size = New Size(156, 25)
                .Font = menuFont
                .TextAlign = ContentAlignment.TopLeft
                ' A transparent background shows the title image here because the label's parent
                ' is the picture box.
                .BackColor = Color.Transparent
                .ForeColor = Color.White
                .Text = "始めから"
                .Enabled = True
                ' Hidden while loading; ShowMenu reveals both options.
                .Visible = False
            End With
            Me.titlePicture.Controls.Add(Me.lblStart)

            Me.lblContinue = New Label
            With Me.lblContinue
                .Location = New Point(450, 340)
                .Size = New Size(156, 25)
                .Font = menuFont
                .TextAlign = ContentAlignment.TopLeft
                .BackColor = Color.Transparent
                .ForeColor = Color.White
                .Text = "続きから"
                .Enabled = True
                .Visible = False
            End With
            Me.titlePicture.Controls.Add(Me.lblContinue)


            Me.lblProgress = New Label
            With Me.lblProgress
                .Location = New Point(800, 550)
                .Size = New Size(256, 25)
                .Font = menuFont
                .TextAlign = ContentAlignment.TopCenter
                .BackColor = Color.Transparent
                .ForeColor = Color.White
                .Text = "タイトル読み込み"
                .Enabled = True
                ' The progress label is the only one shown while loading, and SetProgressText
                ' updates it.
                .Visible = True
            End With
            Me.titlePicture.Controls.Add(Me.lblProgress)


            ' Refresh, Show and DoEvents get the title painted before the caller continues its
            ' synchronous loading.
            Me.titlePicture.Refresh()
            target.Show()
            Application.DoEvents()
        Else
            ' When the file is missing, the user is told, no controls are created and False is
            ' returned.
            MsgBox("タイトル画像が見つかりません")
            result = False
        End If

        Return result
    End Function
#End Region

#Region "デリゲート"
    ''' <summary>
    ''' Both delegates take no parameters, so the events carry no data.
    ''' </summary>
    Public Delegate Sub StartHandler()
    Public Delegate Sub ContinueHandler()
#End Region

End Class
#End Region
