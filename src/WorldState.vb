''' <summary>
''' ゲームの状態を管理するクラスです
''' </summary>
Public Class WorldState

    ''' <summary>
    ''' マスのコレクションです
    ''' </summary>
    Private blockList As New Collection
    ''' <summary>
    ''' 地形のコレクションです
    ''' </summary>
    Private terrainList As New Collection
    ''' <summary>
    ''' 資源のコレクションです
    ''' </summary>
    Private resourceList As New Collection
    ''' <summary>
    ''' 施設のコレクションです
    ''' </summary>
    Private buildingList As New Collection
    ''' <summary>
    ''' 施設の必要条件のコレクションです
    ''' </summary>
    Private buildingRequireList As New Collection
    ''' <summary>
    ''' 国のコレクションです
    ''' </summary>
    Private nationList As New Collection
    ''' <summary>
    ''' 科学のコレクションです
    ''' </summary>
    Private techList As New Collection
    ''' <summary>
    ''' マスの改善計画のコレクションです
    ''' </summary>
    Private blockImproveList As New Collection
    ''' <summary>
    ''' 研究予定の科学のコレクションです
    ''' </summary>
    Private techQueueList As New Collection

    ''' <summary>
    ''' Builds one improvement record for every cell of every block: 20 blocks × 5 columns × 8 rows
    ''' gives 800 StatusRecord entries. They are added without keys, so every later lookup walks the
    ''' whole collection and matches on BlockId, BlockX and BlockY. The bounds 1–5 and 1–8 used here
    ''' are the same bounds that HasAdjacentBuilding, CountAdjacentBonuses and ActivateNeighbors
    ''' check before they look up a neighbour.
    ''' </summary>
    Public Sub New()

        Dim tList As StatusRecord
        Dim blockId As Integer
        Dim blockX As Integer
        Dim blockY As Integer

        For blockId = 1 To 20
            For blockX = 1 To 5
                For blockY = 1 To 8
                    tList = New StatusRecord()
                    With tList
                        .BlockId = blockId
                        .BlockX = blockX
                        .BlockY = blockY
                    End With
                    ' Records are inserted block by block, then column, then row, and
                    ' SaveGameState writes them back out in this same order.
                    Me.blockImproveList.Add(tList)
                    tList = Nothing
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' すべてのマスが可視化されているかどうかを返します
    ''' </summary>
    Public Function AllTilesRevealed() As Boolean

        ' Starts as True, so an empty tile collection reports every tile as revealed; the first
        ' tile whose IsEnabled is False ends the scan with False.
        Dim allTerVis As Boolean = True
        Dim bList As ItemRecord

        For Each bList In Me.blockList 'マスのループ
            With bList
                If .IsEnabled = False Then
                    allTerVis = False
                    Exit For
                End If
            End With
        Next

        AllTilesRevealed = allTerVis

    End Function

    ''' <summary>
    ''' すべてのマス改善が準備済みかどうかを返します
    ''' </summary>
    Public Function AllCellsReady() As Boolean

        ' Delay works as a stage number across the class: ActivateNeighbors moves 0 to 1,
        ' MarkCellAssigned sets 2, AdvanceCellProgress and ClearCellBuilding set 3, AssignBuilding
        ' sets 4, CompleteImprovements turns 4 into 5, and AdvanceTurn gives the starting cell 6.
        ' This check passes only when no record is below 3, and an empty list also returns True.
        Dim allMove As Boolean = True
        Dim uList As StatusRecord

        For Each uList In Me.blockImproveList 'マス改善のループ
            With uList
                If .Delay < 3 Then
                    allMove = False
                    Exit For
                End If
            End With
        Next

        AllCellsReady = allMove

    End Function

    ''' <summary>
    ''' 国の名前を返します
    ''' </summary>
    ''' <param name="nationId">対象ID</param>
    Public Function GetNationName(ByVal nationId As Integer) As String

        ' Walks the unkeyed-by-lookup nation list and takes the first record whose Index matches;
        ' an unknown ID returns an empty string.
        Dim ret As String = ""
        Dim nList As LabeledRecord

        For Each nList In Me.nationList 'リストのループ
            With nList
                If .Index = nationId Then
                    ret = .Title
                    Exit For
                End If
            End With
        Next
        GetNationName = ret

    End Function

    ''' <summary>
    ''' 国の指定された値を返します
    ''' </summary>
    ''' <param name="nationId">対象ID</param>
    ''' <param name="statType">値の種類</param>
    Public Function GetNationStat(ByVal nationId As Integer, ByVal statType As LabeledRecord.LabeledField) As Integer

        ' Returns 0 when no nation has the given Index; otherwise GetFieldValue picks the field
        ' chosen by statType from the first matching record.
        Dim kp As Integer = 0
        Dim nList As LabeledRecord

        For Each nList In Me.nationList 'リストのループ
            With nList
                If .Index = nationId Then
                    kp = .GetFieldValue(statType)
                    Exit For
                End If
            End With
        Next
        GetNationStat = kp

    End Function

    ''' <summary>
    ''' 国のボーナス倍率を返します(0.6～2)
    ''' </summary>
    ''' <param name="nationId">対象ID</param>
    Public Function GetNationMultiplier(ByVal nationId As Integer) As Double

        ' Stays 0 when no nation matches, because the 0.6 floor is applied only inside the
        ' matching branch.
        Dim ret As Double = 0
        Dim nList As LabeledRecord

        For Each nList In Me.nationList 'リストのループ
            With nList
                If .Index = nationId Then
                    ' The multiplier is (EndY + Spacing) / 1000, clamped to the range 0.6–2. For
                    ' example, EndY 700 and Spacing 500 give 1.2; 200 and 100 give 0.3, which is
                    ' raised to 0.6; 1800 and 900 give 2.7, which is cut to 2.
                    ret = (.EndY + .Spacing) / 1000
                    If ret < 0.6 Then
                        ret = 0.6
                    End If
                    If ret > 2 Then
                        ret = 2
                    End If
                    Exit For
                End If
            End With
        Next
        GetNationMultiplier = ret

    End Function

    ''' <summary>
    ''' イベントの結果番号を返します
    ''' </summary>
    ''' <param name="blockId">マスID</param>
    ''' <param name="blockType">マスタイプ</param>
    ''' <param name="blockX">マス座標(X)</param>
    ''' <param name="blockY">マス座標(Y)</param>
    Public Function RollEventOutcome(ByVal blockId As Integer, ByVal blockType As Integer, ByVal blockX As Integer, ByVal blockY As Integer) As Integer

        Dim tNum As Integer
        Dim ret As Integer

        'タイプ番号を生成
        tNum = (blockId + blockType + blockX + blockY) Mod 20
        ' tNum is the sum of the four inputs Mod 20, and only remainders 0–5 give outcomes 1–6.
        ' For example, block 3, type 2 and position (1, 4) sum to 10, which falls to Case Else and
        ' gives 0, while a sum of 22 gives remainder 2 and outcome 3. A negative sum gives a
        ' negative remainder and therefore also 0.
        Select Case tNum
            Case 0 : ret = 1
            Case 1 : ret = 2
            Case 2 : ret = 3
            Case 3 : ret = 4
            Case 4 : ret = 5
            Case 5 : ret = 6
            Case Else : ret = 0
        End Select

        '施設7が完成していなければ結果なし
        If Me.CountCompletedBuildings(7) = 0 Then
            ' The roll is cancelled after it is computed whenever no cell has building 7 finished.
            ' CountCompletedBuildings counts only Delay exactly 5, so a building at stage 6 would
            ' not enable events.
            ret = 0
        End If

        RollEventOutcome = ret

    End Function

    ''' <summary>
    ''' ランキングの発表メッセージを返します
    ''' </summary>
    ''' <param name="turnNum">ターン数</param>
    ''' <param name="kakkoiUnitName">かっこいいユニット名称</param>
    ''' <param name="directPopupType">表示するポップアップの種類</param>
    ''' <param name="rankUpVal">順位に応じた加算値</param>
    Public Function BuildRankingMessage(ByVal turnNum As Integer, ByVal koushiritsuX As Integer, ByVal findBlockType As Integer, ByVal kougyouPower As Integer, ByVal findResourceType As Integer, ByVal keizaiPower As Integer, ByVal koushiritsuY As Integer, ByVal heisiNum As Integer, ByVal kakkoiUnitName As String, ByVal kakkoiVal As Integer, ByVal nouringyouPower As Integer, ByRef directPopupType As Integer, ByRef rankUpVal As Integer) As String

        ' Builds one ranking announcement. The player's own figures become one row, each loaded
        ' nation adds a row taken from its record fields, and the rows are sorted on column 1 and
        ' printed with their positions. turnNum Mod 6 chooses one of six categories, and the same
        ' selector chooses both the row values and the popup type. The two ByRef outputs are
        ' written only when the player's own row lands in the first six positions.
        Dim ret As String = ""
        Dim historyEventList As New ArrayList
        Dim pList As Helpers.SortRecord
        Dim otherFlg As Boolean
        Dim histNum As Integer
        Dim suikouTaiseiPower As Integer

        ' The own row is always added first. Its cell 0 holds the fixed kingdom label, and that
        ' same label is used after sorting to recognise the own row, so a nation whose Title
        ' equals it would be printed as the player's row.
        pList = New Helpers.SortRecord(1)
        pList.SetCell(0, "ロンデール王国")

        ' The category cycles with the turn. For example, turn 13 gives 13 Mod 6 = 1, the industry
        ' ranking, and turn 14 gives 2, the national power ranking.
        Select Case turnNum Mod 6
            Case 0 '経済力ランキング
                pList.SetCell(1, keizaiPower)
                ret = "世界の<color=#00ffff>経済力</color>ランキングが発表されました"
            Case 1 '工業力ランキング
                pList.SetCell(1, kougyouPower)
                ret = "世界の<color=#00ffff>工業力</color>ランキングが発表されました"
            Case 2 '国力ランキング
                ' National power is ((koushiritsuX + koushiritsuY) × 500 + the three powers) / 10,
                ' truncated by Fix. For example, X 2, Y 3, keizai 100, kougyou 200 and nouringyou
                ' 50 give (2500 + 350) / 10 = 285.
                pList.SetCell(1, Fix(((koushiritsuX + koushiritsuY) * 500 + keizaiPower + kougyouPower + nouringyouPower) / 10))
                ret = "世界の<color=#00ffff>国力</color>ランキングが発表されました"
            Case 3 '支持率ランキング
                pList.SetCell(1, Fix(koushiritsuY * 10 * ((heisiNum + 1) / (koushiritsuY + heisiNum + 1)) * 10))
                ' Cell 1 ends up with koushiritsuX × 50 + koushiritsuY × 20 − heisiNum × 20,
                ' floored at 0. For example, X 4, Y 3 and 5 soldiers give 200 + 60 − 100 = 160,
                ' while 15 soldiers would give −80, which is raised to 0.
                suikouTaiseiPower = Fix(koushiritsuX * 50 + koushiritsuY * 20 - heisiNum * 20)
                If suikouTaiseiPower < 0 Then
                    suikouTaiseiPower = 0
                End If
                pList.SetCell(1, suikouTaiseiPower)
                ret = "世界の<color=#00ffff>支持率</color>ランキングが発表されました"
            Case 4 'かっこいいユニットランキング
                pList.SetCell(1, kakkoiVal)
                ret = "世界の<color=#00ffff>かっこいいユニット</color>ランキングが発表されました"
            Case 5 '食料生産力ランキング
                pList.SetCell(1, nouringyouPower)
                ret = "世界の<color=#00ffff>食料生産力</color>ランキングが発表されました"
        End Select

        historyEventList.Add(pList)

        Dim nList As LabeledRecord

        ' Each nation contributes a row built from its own record fields, using the same category
        ' selector as the player's row.
        For Each nList In Me.nationList 'リストのループ
            With nList
                pList = New Helpers.SortRecord(1)
                pList.SetCell(0, .Title)

                Select Case turnNum Mod 6
                    Case 0 '経済力ランキング
                        pList.SetCell(1, .EndY)
                    Case 1 '工業力ランキング
                        pList.SetCell(1, .Spacing)
                    Case 2 '国力ランキング
                        ' This is the same national power formula as the player's, with StartX and
                        ' StartY in place of the two koushiritsu inputs and EndY, Spacing and
                        ' Margin in place of the three powers.
                        pList.SetCell(1, Fix(((.StartX + .StartY) * 500 + .EndY + .Spacing + .Margin) / 10))
                    Case 3 '支持率ランキング
                        ' Uses the same weights as the player's support score, with EndX in the
                        ' soldier slot, but this value is not floored at zero.
                        pList.SetCell(1, Fix(.StartX * 50 + .StartY * 20 - .EndX * 20))
                    Case 4 'かっこいいユニットランキング
                        pList.SetCell(1, .Offset)
                    Case 5 '食料生産力ランキング
                        pList.SetCell(1, .Margin)
                End Select

                historyEventList.Add(pList)
            End With
        Next

        ' A null character separates the heading from the ranking rows. A second null character is
        ' added after the sixth row below.
        ret = ret & vbNullChar

        ' The order comes from Helpers.RecordComparer keyed on column 1, the score cell. histNum
        ' then numbers the rows in that sorted order starting from 1.
        Dim comparer1 As New Helpers.SortState
        comparer1.SetSortColumn(1)
        comparer1.SetSortColumn(1)
        Dim hisListSorter As New Helpers.RecordComparer(comparer1)
        historyEventList.Sort(hisListSorter)

        histNum = 1
        otherFlg = False
        For Each pList In historyEventList
            ' Other countries are printed as "position, name, (score p)". The player's row is
            ' printed with a gold colour tag instead.
            If pList.GetCell(0) <> "ロンデール王国" Then
                ret = ret & histNum & "位  " & pList.GetCell(0) & "(" & pList.GetCell(1) & "p)" & vbCrLf
            ElseIf turnNum Mod 6 = 4 Then 'かっこいい場合の自国表示
                ' In the cool-unit category, the player's row shows the unit name instead of the
                ' country label. If that name is empty, the row is left out, but histNum still
                ' advances, so the numbering skips a position and no reward is set.
                If kakkoiUnitName <> "" Then
                    ret = ret & histNum & "位  <color=#ffd700>　" & kakkoiUnitName & "</color>(" & pList.GetCell(1) & "p)" & vbCrLf
                    otherFlg = True '自国を表示したフラグをON
                End If
            Else
                ret = ret & histNum & "位  <color=#ffd700>　" & pList.GetCell(0) & "</color>(" & pList.GetCell(1) & "p)" & vbCrLf
                otherFlg = True '自国を表示したフラグをON
            End If
            ' After the sixth position, a second null character is placed, whether or not the
            ' player's row was among the first six.
            If histNum = 6 Then
                ret = ret & vbNullChar
            End If
            ' The reward depends on the player's position: 1st gives 10, 2nd 7, 3rd 5, 4th 3, 5th
            ' 2 and 6th 1. Rows from position 7 on never set it, and otherFlg is cleared right
            ' after use so later rows cannot overwrite the value.
            If histNum < 7 Then '7位以下は対象外
                If otherFlg = True Then
                    If histNum = 1 Then
                        rankUpVal = 10
                    ElseIf histNum = 2 Then
                        rankUpVal = 7
                    ElseIf histNum = 3 Then
                        rankUpVal = 5
                    ElseIf histNum = 4 Then
                        rankUpVal = 3
                    ElseIf histNum = 5 Then
                        rankUpVal = 2
                    Else
                        rankUpVal = 1
                    End If
                    otherFlg = False 'リセット
                    ' The popup type follows the same Mod 6 category as the heading. When the
                    ' player is not printed in the top six, both ByRef values keep whatever the
                    ' caller passed in.
                    Select Case turnNum Mod 6
                        Case 0
                            directPopupType = 152 '経済力
                        Case 1
                            directPopupType = 147 '工業力
                        Case 2
                            directPopupType = 150 '国力
                        Case 3
                            directPopupType = 149 '支持率
                        Case 4
                            directPopupType = 151 'かっこいいユニット
                        Case 5
                            directPopupType = 148 '食料生産力
                    End Select
                End If
            End If
            histNum = histNum + 1
        Next

        BuildRankingMessage = ret

    End Function

    ''' <summary>
    ''' 計画中の改善のコレクションを返します
    ''' </summary>
    Public Function GetPendingCells() As Collection

        ' Gathers every cell at stage 2 (assigned but not yet finished) into a new Collection, one
        ' row per cell. Cell 0 holds AdventurerId, cell 1 BlockId and cell 2 Armor, the terrain ID
        ' that AdvanceTurn rolls.
        Dim retList As New Collection
        Dim sList As StatusRecord
        Dim pList As Helpers.SortRecord

        For Each sList In Me.blockImproveList 'リストのループ
            With sList
                If .Delay = 2 Then
                    pList = New Helpers.SortRecord(2)
                    pList.SetCell(0, .AdventurerId)
                    pList.SetCell(1, .BlockId)
                    pList.SetCell(2, .Armor)
                    retList.Add(pList)
                End If
            End With
        Next

        GetPendingCells = retList

    End Function

    ''' <summary>
    ''' 指定された割り当てを解除します
    ''' </summary>
    ''' <param name="assignId">割り当てID</param>
    Public Sub ReleaseCellAssignment(ByVal assignId As Integer)

        ' Only the first record holding assignId is released, back to stage 1. Charge is not
        ' touched, so progress already made stays on the cell if it is assigned again.
        Dim sList As StatusRecord

        For Each sList In Me.blockImproveList 'リストのループ
            With sList
                If .AdventurerId = assignId Then
                    .AdventurerId = 0
                    .Delay = 1
                    Exit For
                End If
            End With
        Next

    End Sub

    ''' <summary>
    ''' 割り当てられたマスの進行を進めます
    ''' </summary>
    ''' <param name="assignId">割り当てID</param>
    ''' <param name="addValue">加算値</param>
    ''' <param name="isCancel">完了しなかった場合に割り当てを解除するか</param>
    ''' <param name="findBlockId">発見されたマスID</param>
    ''' <param name="isComplete">完了したか</param>
    ''' <returns>新しいマスが可視化されたか</returns>
    Public Function AdvanceCellProgress(ByVal assignId As Integer, ByVal addValue As Integer, ByVal isCancel As Boolean, ByVal nationId As Integer, ByRef findBlockId As Integer, ByRef isComplete As Boolean) As Boolean

        ' Adds progress to the one cell held by assignId. When its Charge reaches MaxCharge, the
        ' cell moves to stage 3, its assignee is cleared and its orthogonal neighbours open. If
        ' the cell carries a link in Timer, the linked block is revealed and the matching edge
        ' cell on that block opens. The return value is True only when a block that was hidden
        ' becomes visible. nationId is not read.
        Dim ret As Boolean = False
        Dim sList As StatusRecord
        Dim otherList As StatusRecord
        Dim tile As ItemRecord

        ' Both outputs are reset first, so a caller whose assignId matches no record gets False, 0
        ' and False back.
        isComplete = False
        findBlockId = 0

        For Each sList In Me.blockImproveList 'リストのループ
            With sList
                If .AdventurerId = assignId Then
                    .Charge = .Charge + addValue
                    ' Completion is tested with >=, so overshoot counts. For example, Charge 40
                    ' plus addValue 15 gives 55, which completes a cell whose MaxCharge is 50;
                    ' with addValue 5 it stays at 45 and is only released if isCancel is set.
                    If .Charge >= .MaxCharge Then
                        .Delay = 3
                        .AdventurerId = 0
                        isComplete = True
                        ' Completing a cell opens its up, down, left and right neighbours that are
                        ' still at stage 0, which lets exploration spread outward.
                        Me.ActivateNeighbors(.BlockId, .BlockX, .BlockY)
                        ' Timer holds a target block ID that AdvanceTurn places on edge cells
                        ' through SetCellTimer. A value of 0 means the cell links nowhere.
                        If .Timer > 0 Then
                            findBlockId = .Timer
                            ' findBlockId is reported even when the target is already visible, but
                            ' ret turns True only for a newly revealed block.
                            If Not Me.IsTileRevealed(.Timer) Then
                                ret = True
                                Try
                                    ' Collection.Item raises an error for a missing key, and the
                                    ' Try block swallows it. A missing target therefore leaves its
                                    ' visibility unchanged without stopping the completion.
                                    tile = Me.blockList.Item("ID" & .Timer)
                                    tile.IsEnabled = True
                                Catch ex As Exception
                                End Try
                            End If
                            ' Looks for the edge cell on the target block whose own Timer points
                            ' back to this block. Opening it (0 to 1) lets play continue from the
                            ' arriving side; the first such record ends the search.
                            For Each otherList In Me.blockImproveList 'リストのループ
                                If otherList.Timer = .BlockId And otherList.BlockId = .Timer Then
                                    If otherList.Delay = 0 Then
                                        otherList.Delay = 1
                                    End If
                                    Exit For
                                End If
                            Next
                        End If
                    ElseIf isCancel Then
                        ' A cancel applies only when the charge is still short of MaxCharge. The
                        ' accumulated Charge is kept, as in ReleaseCellAssignment.
                        .AdventurerId = 0
                        .Delay = 1
                    End If
                    ' Only the first record with the given assignId is processed.
                    Exit For
                End If
            End With
        Next

        AdvanceCellProgress = ret

    End Function

    ''' <summary>
    ''' 建設中の改善を進め、完了したものを完成にします
    ''' </summary>
    ''' <param name="nationId">対象国ID</param>
    ''' <param name="message">完了メッセージ</param>
    ''' <returns>対象国の改善が完了したか</returns>
    Public Function CompleteImprovements(ByVal nationId As Integer, ByRef message As String) As Boolean

        ' Counts down every cell under construction (stage 4) by one. A cell becomes built (stage
        ' 5) when its MonthsLeft reaches exactly 0, so the starting value set by AssignBuilding
        ' needs to be at least 1. The return value tells whether any completed cell lies in the
        ' block whose ID equals nationId, while the message counts completions across all blocks.
        Dim compNum As Integer = 0
        Dim found As Boolean = False
        Dim tList As StatusRecord

        For Each tList In Me.blockImproveList 'リストのループ
            With tList
                If .Delay = 4 Then
                    ' For example, a building whose OffsetX is 3 is set to MonthsLeft 3 by
                    ' AssignBuilding and turns to stage 5 on the third call.
                    .MonthsLeft = .MonthsLeft - 1
                    If .MonthsLeft = 0 Then
                        .Delay = 5
                        compNum = compNum + 1
                        If found = False And .BlockId = nationId Then
                            found = True
                        End If
                    End If
                End If
            End With
        Next

        ' The message is empty when nothing finished this call; otherwise it carries the total
        ' count, for example "(2ヶ所)".
        If compNum > 0 Then
            message = "改善の建設が完了しました(" & compNum & "ヶ所)"
        Else
            message = ""
        End If

        CompleteImprovements = found

    End Function

    ''' <summary>
    ''' 研究予定の先頭の科学を進め、完了したら予定から外します
    ''' </summary>
    ''' <param name="point">研究ポイント</param>
    ''' <returns>完了した科学のID</returns>
    Public Function ConsumeQueuedTech(ByVal point As Integer) As Integer

        ' Works only on the head of the research queue. The loop is entered once and always exits
        ' after the first entry. If TryConsume(point) returns False, the head stays queued and 0
        ' is returned. Otherwise the head's Id is returned and its "ID" key is removed from the
        ' queue.
        Dim ret As Integer = 0
        Dim pList As Helpers.SortRecord
        Dim tech As LimitedSession

        If Me.techQueueList.Count > 0 Then
            For Each pList In Me.techQueueList 'リストのループ
                ' Each queue entry holds a tech ID in cell 0, and techList is keyed "ID" & ID, so
                ' a queued ID with no loaded tech raises from Collection.Item.
                tech = Me.techList.Item("ID" & pList.GetCell(0))
                If tech.TryConsume(point) = False Then
                    Exit For
                End If
                ret = tech.Id
                Me.techQueueList.Remove("ID" & pList.GetCell(0))
                Exit For
            Next
        End If

        ConsumeQueuedTech = ret

    End Function

    ''' <summary>
    ''' 科学が研究可能かを返します
    ''' </summary>
    ''' <param name="techId">対象科学ID</param>
    Public Function IsTechAvailable(ByVal techId As Integer) As Boolean

        ' An unknown techId makes Collection.Item raise; the error is caught and the result stays
        ' False. A known ID returns the tech's IsLocked value.
        Dim ret As Boolean = False

        Try
            Dim tech As LimitedSession = Me.techList.Item("ID" & techId)
            ret = tech.IsLocked
        Catch ex As Exception
        End Try

        IsTechAvailable = ret

    End Function

    ''' <summary>
    ''' 科学に印が付いているかを返します
    ''' </summary>
    ''' <param name="techId">対象科学ID</param>
    Public Function IsTechMarked(ByVal techId As Integer) As Boolean

        ' As with IsTechAvailable, a missing key is caught and gives False; otherwise the result
        ' is the tech's IsHidden value.
        Dim ret As Boolean = False

        Try
            Dim tech As LimitedSession = Me.techList.Item("ID" & techId)
            ret = tech.IsHidden
        Catch ex As Exception
        End Try

        IsTechMarked = ret

    End Function

    ''' <summary>
    ''' 資源を可視化します
    ''' </summary>
    ''' <param name="item">対象ID</param>
    Public Function RevealResource(ByVal item As Integer) As String

        ' The resource is matched on OffsetX, not on Id. Only the first match is activated, and an
        ' unmatched item returns an empty message. Save and load store active resources by Id.
        Dim tList As TrackRecord
        Dim ret As String = ""

        For Each tList In Me.resourceList 'リストのループ
            With tList
                If .OffsetX = item Then
                    .IsActive = True
                    ret = .Name & "が可視化されました"
                    Exit For
                End If
            End With
        Next

        RevealResource = ret

    End Function

    ''' <summary>
    ''' 施設を建設可能にします
    ''' </summary>
    ''' <param name="item">対象ID</param>
    Public Function UnlockBuilding(ByVal item As Integer) As String

        ' The building is matched on Rank, and only the first match is made visible.
        ' GetBuildableMessage does the same for every building with that Rank.
        Dim tList As ShotRecord
        Dim ret As String = ""

        For Each tList In Me.buildingList 'リストのループ
            With tList
                If .Rank = item Then
                    .IsVisible = True
                    ret = .Name & "が建設可能になりました"
                    Exit For
                End If
            End With
        Next

        UnlockBuilding = ret

    End Function

    ''' <summary>
    ''' エクスポートされた状況を復元します
    ''' </summary>
    ''' <param name="pline">対象文字列</param>
    Public Sub LoadGameState(ByVal pline As String)

        ' Restores the text written by SaveGameState: six sections separated by "/". They hold
        ' cell records separated by ":" with fields separated by ";", then revealed block IDs,
        ' active resource IDs, visible building IDs, tech entries as "id;a;b", and queued tech IDs
        ' in queue order. Each section first resets its objects and then applies the saved values,
        ' so the result replaces the current state instead of merging with it.
        Dim line As String = pline
        Dim lineValue() As String
        Dim lineValSub() As String
        Dim lineValSubSub() As String
        Dim i As Integer
        Dim sList As StatusRecord
        Dim bList As ItemRecord
        Dim uList As TrackRecord
        Dim rList As ShotRecord
        Dim tList As LimitedSession
        Dim qList As Helpers.SortRecord

        lineValue = line.Split("/"c)

        ' Anything other than exactly six sections (UBound 5) leaves the whole state untouched.
        If UBound(lineValue) = 5 Then

            'ステータス復元
            lineValSub = lineValue(0).Split(":"c)
            ' The first three ";" fields of each entry locate the cell by BlockId, BlockX and
            ' BlockY, and the whole entry is then passed to Deserialize. An entry that matches no
            ' cell is ignored.
            For i = 0 To UBound(lineValSub)
                lineValSubSub = lineValSub(i).Split(";"c)
                For Each sList In Me.blockImproveList 'リストのループ
                    With sList
                        If .BlockId = CInt(lineValSubSub(0)) AndAlso .BlockX = CInt(lineValSubSub(1)) AndAlso .BlockY = CInt(lineValSubSub(2)) Then
                            .Deserialize(lineValSub(i))
                            Exit For
                        End If
                    End With
                Next
            Next

            'マスの可視化状態を復元
            For Each bList In Me.blockList
                ' Every tile is hidden before the saved IDs are applied, so tiles missing from
                ' section 1 end up hidden.
                bList.IsEnabled = False
            Next

            ' Section 1 is a list of block IDs separated by ":". Each ID enables the first tile
            ' with that Id.
            lineValSub = lineValue(1).Split(":"c)
            For i = 0 To UBound(lineValSub)
                For Each bList In Me.blockList
                    If bList.Id = CInt(lineValSub(i)) Then
                        bList.IsEnabled = True
                        Exit For
                    End If
                Next
            Next

            'ユニットの可視化状態を復元
            For Each uList In Me.resourceList
                ' Resources are reset before the saved list is applied. An empty section 2 is
                ' skipped, which leaves all of them in their reset state.
                uList.Reset()
            Next

            If lineValue(2) <> "" Then
                lineValSub = lineValue(2).Split(":"c)
                For i = 0 To UBound(lineValSub)
                    For Each uList In Me.resourceList
                        If uList.Id = CInt(lineValSub(i)) Then
                            uList.IsActive = True
                            Exit For
                        End If
                    Next
                Next
            End If

            '施設の可視化状態を復元
            For Each rList In Me.buildingList
                ' Buildings are reset the same way, and section 3 then marks the listed IDs as
                ' visible again.
                rList.Reset()
            Next

            If lineValue(3) <> "" Then
                lineValSub = lineValue(3).Split(":"c)
                For i = 0 To UBound(lineValSub)
                    For Each rList In Me.buildingList
                        If rList.Id = CInt(lineValSub(i)) Then
                            rList.IsVisible = True
                            Exit For
                        End If
                    Next
                Next
            End If

            '科学の状態を復元
            For Each tList In Me.techList
                ' Techs are reset first. Each entry in section 4 is "id;a;b", and the two trailing
                ' fields are handed to Restore on the tech with that Id.
                tList.Reset()
            Next

            If lineValue(4) <> "" Then
                lineValSub = lineValue(4).Split(":"c)
                For i = 0 To UBound(lineValSub)
                    lineValSubSub = lineValSub(i).Split(";"c)
                    For Each tList In Me.techList
                        If tList.Id = CInt(lineValSubSub(0)) Then
                            tList.Restore(lineValSubSub(1), lineValSubSub(2))
                            Exit For
                        End If
                    Next
                Next
            End If

            '研究予定をクリア
            For Each qList In Me.techQueueList
                ' The queue is emptied by key before the saved order is rebuilt.
                Me.techQueueList.Remove("ID" & qList.GetCell(0))
            Next

            '研究予定を復元
            If lineValue(5) <> "" Then
                ' Queue entries are re-added in the order they were saved, so the research order
                ' survives a round trip. Each one is keyed "ID" & value, and a repeated ID would
                ' make Collection.Add raise.
                lineValSub = lineValue(5).Split(":"c)
                For i = 0 To UBound(lineValSub)
                    qList = New Helpers.SortRecord(0)
                    qList.SetCell(0, lineValSub(i))
                    Me.techQueueList.Add(qList, "ID" & qList.GetCell(0))
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' 現在の状況をエクスポートします
    ''' </summary>
    Public Function SaveGameState() As String

        ' Six slots (0–5) joined by "/" give exactly the five separators that LoadGameState
        ' requires through its UBound = 5 check.
        Dim lineValue(5) As String
        Dim exportLineVal As String

        'すべてのマス改善を出力
        Dim tList As StatusRecord
        For Each tList In Me.blockImproveList 'リストのループ
            ' Every cell is written, whatever its stage. LoadGameState splits on ":" and then ";",
            ' so Serialize output needs BlockId, BlockX and BlockY as its first three ";" fields
            ' and must not contain ":" or "/".
            lineValue(0) = lineValue(0) & tList.Serialize() & ":"
        Next

        ' The loop leaves a trailing ":" after the last entry, and the string is passed through
        ' Helpers.TrimLastChar before joining. The same pattern follows each section below.
        lineValue(0) = Helpers.TrimLastChar(lineValue(0))

        'すべてのマスの可視化情報を出力
        Dim tList2 As ItemRecord
        For Each tList2 In Me.blockList 'リストのループ
            If tList2.IsEnabled Then
                ' Only revealed tiles are listed, matching the way LoadGameState hides everything
                ' and then enables the listed IDs.
                lineValue(1) = lineValue(1) & tList2.Id & ":"
            End If
        Next

        lineValue(1) = Helpers.TrimLastChar(lineValue(1))

        'すべてのユニットの可視化情報を出力
        Dim uList As TrackRecord
        For Each uList In Me.resourceList 'リストのループ
            If uList.IsActive Then
                ' Active resources are written by Id, which is the field LoadGameState matches on.
                lineValue(2) = lineValue(2) & uList.Id & ":"
            End If
        Next

        lineValue(2) = Helpers.TrimLastChar(lineValue(2))

        'すべての施設の可視化情報を出力
        Dim bList As ShotRecord
        For Each bList In Me.buildingList 'リストのループ
            If bList.IsVisible Then
                ' Visible buildings are written by Id as well.
                lineValue(3) = lineValue(3) & bList.Id & ":"
            End If
        Next

        lineValue(3) = Helpers.TrimLastChar(lineValue(3))

        'すべての科学の情報を出力
        Dim tList7 As LimitedSession
        For Each tList7 In Me.techList 'リストのループ
            With tList7
                ' Every tech is written, not just researched ones. LoadGameState reads the result
                ' as id, then two values passed to Restore.
                lineValue(4) = lineValue(4) & .Serialize() & ":"
            End With
        Next

        lineValue(4) = Helpers.TrimLastChar(lineValue(4))

        '研究予定を出力
        Dim qList As Helpers.SortRecord
        For Each qList In Me.techQueueList
            ' Queue entries have a single cell, so JoinCells yields just the tech ID. The
            ' collection order is the research order.
            lineValue(5) = lineValue(5) & qList.JoinCells(";") & ":"
        Next

        lineValue(5) = Helpers.TrimLastChar(lineValue(5))

        ' Empty sections stay as empty strings between the slashes, which the loader's "<> """
        ' checks on sections 2–5 rely on.
        exportLineVal = Join(lineValue, "/")

        SaveGameState = exportLineVal

    End Function

    ''' <summary>
    ''' 新しく建設可能になった施設の情報を返します
    ''' </summary>
    ''' <param name="item">対象ID</param>
    Public Function GetBuildableMessage(ByVal item As Integer) As String

        ' Unlike UnlockBuilding, every building whose Rank equals item is made visible, and one
        ' line is added for each through Helpers.AppendLine. No match gives an empty string.
        Dim ret As String = ""
        Dim tList As ShotRecord

        For Each tList In Me.buildingList 'リストのループ
            With tList
                If .Rank = item Then
                    ret = Helpers.AppendLine(ret, .Name & "が建設可能になりました")
                    .IsVisible = True
                End If
            End With
        Next

        GetBuildableMessage = ret

    End Function

    ''' <summary>
    ''' 建設可能な施設の情報を返します
    ''' </summary>
    ''' <param name="item">対象科学ID</param>
    ''' <param name="pSciVal">現在の値</param>
    Public Function GetBuildingOptions(ByVal item As Integer, ByVal pSciVal As Integer) As System.Collections.ArrayList

        ' Lists the visible buildings whose requirement record has flag item set, one 8-cell row
        ' per match. Cell 0 is fixed at 0, then come the name, the three yields Width, Height and
        ' Depth that ComputeCellYield adds, OffsetY, OffsetX (the countdown AssignBuilding uses)
        ' and the building Id.
        Dim itemLine As New System.Collections.ArrayList
        Dim tList As ShotRecord
        Dim tList2 As FlagSet
        Dim pList As Helpers.SortRecord

        For Each tList In Me.buildingList 'リストのループ
            With tList
                If .IsVisible Then
                    For Each tList2 In Me.buildingRequireList 'リストのループ
                        ' Requirement records are matched to buildings through Counter = Id. A
                        ' building with several matching requirement records would appear once for
                        ' each.
                        If tList2.Counter = .Id AndAlso tList2.GetFlag(item) Then
                            pList = New Helpers.SortRecord(7)
                            pList.SetCell(0, 0)
                            pList.SetCell(1, .Name)
                            pList.SetCell(2, .Width)
                            pList.SetCell(3, .Height)
                            pList.SetCell(4, .Depth)
                            pList.SetCell(5, .OffsetY)
                            ' When pSciVal is below the building's OffsetY, cell 5 gets the key
                            ' "ff0000". For example, pSciVal 30 against OffsetY 50 marks the cell,
                            ' and 50 against 50 does not.
                            If pSciVal < .OffsetY Then
                                pList.SetKey(5, "ff0000")
                            End If
                            pList.SetCell(6, .OffsetX)
                            pList.SetCell(7, .Id) '施設ID

                            itemLine.Add(pList)
                        End If
                    Next
                End If
            End With
        Next

        GetBuildingOptions = itemLine

    End Function

    ''' <summary>
    ''' 完成した改善の産出量を合計します
    ''' </summary>
    Public Sub AddCellYields(ByRef nation As Integer, ByRef nation0Home As Integer, ByRef nation1Home As Integer)

        ' Adds the per-cell yields of every cell at stage 5 or higher onto the three ByRef totals.
        ' The caller supplies the starting values, so passing zeros gives a fresh total.
        Dim nval As Integer = 0
        Dim nval2 As Integer = 0
        Dim nval3 As Integer = 0
        Dim tList As StatusRecord

        For Each tList In Me.blockImproveList 'リストのループ
            With tList
                If .Delay >= 5 Then
                    ' The temporaries are cleared for each cell because ComputeCellYield leaves
                    ' its outputs untouched when no record matches.
                    nval = 0
                    nval2 = 0
                    nval3 = 0
                    Me.ComputeCellYield(.BlockId, .BlockX, .BlockY, nval, nval2, nval3)
                    nation = nation + nval
                    nation0Home = nation0Home + nval2
                    nation1Home = nation1Home + nval3
                End If
            End With
        Next

    End Sub

    ''' <summary>
    ''' 施設の指定された値を返します
    ''' </summary>
    ''' <param name="item">対象施設ID</param>
    ''' <param name="attr">値の種類</param>
    Public Function GetBuildingValue(ByVal item As Integer, ByVal attr As ShotRecord.ShotAttribute) As Integer

        ' The first building with the given Id supplies GetAttribute(attr); an unknown ID gives 0.
        Dim ret As Integer = 0
        Dim tList As ShotRecord

        For Each tList In Me.buildingList 'リストのループ
            With tList
                If .Id = item Then
                    ret = .GetAttribute(attr)
                    Exit For
                End If
            End With
        Next

        GetBuildingValue = ret

    End Function

    ''' <summary>
    ''' 隣接マスに指定された施設が完成しているかを返します
    ''' </summary>
    Public Function HasAdjacentBuilding(ByVal blockId As Integer, ByVal blockX As Integer, ByVal blockY As Integer, ByVal buildingId As Integer) As Boolean

        ' Reports whether any of the up to eight surrounding cells in the same block holds
        ' buildingId at stage 5 or higher. A neighbour that exists but has a different building or
        ' a lower stage does not stop the search of the other neighbours.
        Dim ret As Boolean = False
        Dim i As Integer
        Dim j As Integer
        Dim tList As StatusRecord

        ' The 3 × 3 window is clipped to the 5 × 8 grid. For example, corner (1, 1) checks only
        ' (1, 2), (2, 1) and (2, 2), while (3, 4) checks all eight.
        For i = blockX - 1 To blockX + 1
            For j = blockY - 1 To blockY + 1
                If i <> blockX Or j <> blockY Then
                    If i > 0 And i <= 5 And j > 0 And j <= 8 Then
                        For Each tList In Me.blockImproveList 'リストのループ
                            With tList
                                If .BlockId = blockId And .BlockX = i And .BlockY = j Then
                                    ' Both the building ID and a finished stage are required.
                                    ' Stage 6 counts, so the starting cell's building 13 affects
                                    ' its neighbours.
                                    If .BuildingId <> buildingId Or .Delay < 5 Then
                                        Exit For
                                    End If
                                    ret = True
                                    Exit For
                                End If
                            End With
                        Next
                    End If
                End If
            Next
        Next

        HasAdjacentBuilding = ret

    End Function

    ''' <summary>
    ''' 改善に施設の建設を命令します
    ''' </summary>
    Public Sub AssignBuilding(ByVal blockId As Integer, ByVal blockX As Integer, ByVal blockY As Integer, ByVal buildingId As Integer)

        ' An unknown buildingId makes Collection.Item raise here, before any cell is changed.
        Dim building As ShotRecord = Me.buildingList.Item("ID" & buildingId)
        Dim tList As StatusRecord

        For Each tList In Me.blockImproveList 'リストのループ
            With tList
                If .BlockId = blockId And .BlockX = blockX And .BlockY = blockY Then
                    .BuildingId = buildingId
                    .Delay = 4
                    ' The construction countdown starts from the building's OffsetX.
                    ' CompleteImprovements lowers it by one per call.
                    .MonthsLeft = building.OffsetX
                    Exit For
                End If
            End With
        Next

    End Sub

    ''' <summary>
    ''' 改善の施設を取り消します
    ''' </summary>
    Public Sub ClearCellBuilding(ByVal blockId As Integer, ByVal blockX As Integer, ByVal blockY As Integer)

        ' The building is removed and the cell returns to stage 3. It then leaves the building
        ' branch of ComputeCellYield and drops out of AddCellYields, which counts only stage 5 and
        ' above.
        Dim tList As StatusRecord

        For Each tList In Me.blockImproveList 'リストのループ
            With tList
                If .BlockId = blockId And .BlockX = blockX And .BlockY = blockY Then
                    .BuildingId = 0
                    .Delay = 3
                    Exit For
                End If
            End With
        Next

    End Sub

    ''' <summary>
    ''' 地形の名前を返します
    ''' </summary>
    ''' <param name="item">対象ID</param>
    Public Function GetTerrainTypeName(ByVal item As Integer) As String

        ' First terrain with a matching Id; an unknown ID gives an empty string.
        Dim tList As EntryRecord
        Dim ret As String = ""

        For Each tList In Me.terrainList 'リストのループ
            With tList
                If .Id = item Then
                    ret = .Name
                    Exit For
                End If
            End With
        Next

        GetTerrainTypeName = ret

    End Function

    ''' <summary>
    ''' 施設の必要条件を表示します
    ''' </summary>
    ''' <param name="item">対象施設ID</param>
    Public Function GetPrerequisiteNames(ByVal item As Integer) As String

        ' Builds a "、"-separated list of the terrain names whose flags 1–8 are set in the
        ' building's requirement record. Only the first record with Counter = item is read.
        Dim tList As FlagSet
        Dim ret As String = ""
        Dim pType As Integer

        For Each tList In Me.buildingRequireList 'リストのループ
            With tList
                If .Counter = item Then
                    ' Flags 1–8 line up with the terrain IDs that AdvanceTurn assigns to Armor,
                    ' which are also 1–8.
                    For pType = 1 To 8
                        If .GetFlag(pType) Then
                            ret = ret & Me.GetTerrainTypeName(pType) & "、"
                        End If
                    Next
                    Exit For
                End If
            End With
        Next

        If ret <> "" Then
            ' Drops the final "、". For example, flags 1 and 3 produce "平原-type name、forest-type
            ' name" with no trailing separator.
            ret = ret.Substring(0, ret.Length - 1)
        End If

        GetPrerequisiteNames = ret

    End Function

    ''' <summary>
    ''' 施設が指定された条件を必要とするかを返します
    ''' </summary>
    Public Function HasPrerequisite(ByVal buildingId As Integer, ByVal pNumber As Integer) As Boolean

        ' Only the first requirement record for the building is consulted, and a building with no
        ' record returns False.
        Dim tList As FlagSet
        Dim ret As Boolean = False

        For Each tList In Me.buildingRequireList 'リストのループ
            With tList
                If .Counter = buildingId Then
                    ret = .GetFlag(pNumber)
                    Exit For
                End If
            End With
        Next

        HasPrerequisite = ret

    End Function

    ''' <summary>
    ''' 指定された条件で建設できる可視施設があるかを返します
    ''' </summary>
    Public Function CanBuildAnywhere(ByVal pNumber As Integer) As Boolean

        ' True as soon as one visible building has a requirement record with flag pNumber set. The
        ' inner Exit For only leaves the requirement loop, so ret is checked again to stop the
        ' outer loop.
        Dim ret As Boolean = False
        Dim tList As ShotRecord
        Dim tList2 As FlagSet

        For Each tList In Me.buildingList 'リストのループ
            With tList
                If .IsVisible Then
                    For Each tList2 In Me.buildingRequireList 'リストのループ
                        If tList2.Counter = .Id AndAlso tList2.GetFlag(pNumber) Then
                            ret = True
                            Exit For
                        End If
                    Next
                    If ret Then
                        Exit For
                    End If
                End If
            End With
        Next

        CanBuildAnywhere = ret

    End Function

    ''' <summary>
    ''' 施設の名前を返します
    ''' </summary>
    ''' <param name="item">対象施設ID</param>
    Public Function GetBuildingName(ByVal item As Integer) As String

        ' There is no Exit For, so if several buildings share an Id, the last one's name is
        ' returned.
        Dim ret As String = ""
        Dim tList As ShotRecord

        For Each tList In Me.buildingList 'リストのループ
            With tList
                If .Id = item Then
                    ret = .Name
                End If
            End With
        Next

        GetBuildingName = ret

    End Function

    ''' <summary>
    ''' 指定された施設が完成している改善の数を返します
    ''' </summary>
    Private Function CountCompletedBuildings(ByVal buildingId As Integer) As Integer

        ' Counts cells holding the building at stage exactly 5. A cell at stage 6, such as the
        ' starting cell, is not counted.
        Dim itemNum As Integer = 0
        Dim tList As StatusRecord

        For Each tList In Me.blockImproveList 'リストのループ
            With tList
                If .Delay = 5 And .BuildingId = buildingId Then
                    itemNum = itemNum + 1
                End If
            End With
        Next

        CountCompletedBuildings = itemNum

    End Function

    ''' <summary>
    ''' 指定された産出がある隣接マスの数を返します
    ''' </summary>
    ''' <param name="yieldType">1～3:産出の種類</param>
    Public Function CountAdjacentBonuses(ByVal blockId As Integer, ByVal blockX As Integer, ByVal blockY As Integer, ByVal yieldType As Integer) As Integer

        ' For each finished neighbour (stage 5 or higher with a building), computes a plain yield:
        ' terrain plus active resource plus building plus the same tech bonuses ComputeCellYield
        ' uses. It leaves out adjacency bonuses and multipliers, so the two functions cannot call
        ' each other in a loop. yieldType 1–3 selects which of the three yields must be positive
        ' for that neighbour to add 1. Any other value counts nothing.
        Dim ret As Integer = 0
        Dim i As Integer
        Dim j As Integer
        Dim tList As StatusRecord
        Dim terrain As EntryRecord
        Dim resource As TrackRecord
        Dim building As ShotRecord
        Dim resourceVal As Integer
        Dim resourceVal0Home As Integer
        Dim resourceVal1Home As Integer

        For i = blockX - 1 To blockX + 1
            For j = blockY - 1 To blockY + 1
                If i <> blockX Or j <> blockY Then
                    If i > 0 And i <= 5 And j > 0 And j <= 8 Then
                        For Each tList In Me.blockImproveList 'リストのループ
                            With tList
                                If .BlockId = blockId And .BlockX = i And .BlockY = j Then
                                    ' Neighbours that are unfinished or have no building are
                                    ' skipped. Building IDs 10–12 in ComputeCellYield rely on this
                                    ' count.
                                    If .Delay < 5 Or .BuildingId <= 0 Then
                                        Exit For
                                    End If
                                    ' Armor holds the terrain ID, and its Width, Height and Depth
                                    ' are the base of the three yields.
                                    terrain = Me.terrainList.Item("ID" & .Armor)
                                    resourceVal = terrain.Width
                                    resourceVal0Home = terrain.Height
                                    resourceVal1Home = terrain.Depth
                                    If .ResourceId > 0 Then
                                        resource = Me.resourceList.Item("ID" & .ResourceId)
                                        If resource.IsActive Then
                                            resourceVal = resourceVal + resource.Width
                                            resourceVal0Home = resourceVal0Home + resource.Height
                                            resourceVal1Home = resourceVal1Home + resource.Depth
                                        End If
                                    End If
                                    building = Me.buildingList.Item("ID" & .BuildingId)
                                    resourceVal = resourceVal + building.Width
                                    resourceVal0Home = resourceVal0Home + building.Height
                                    resourceVal1Home = resourceVal1Home + building.Depth
                                    ' Building 5 on resource 7 gains +1 with tech 6 and +3 with
                                    ' tech 7 on the third yield, but only while that resource is
                                    ' active. This copies the rule in ComputeCellYield.
                                    If building.Id = 5 And .ResourceId = 7 Then
                                        resource = Me.resourceList.Item("ID" & .ResourceId)
                                        If resource.IsActive Then
                                            If Me.IsTechResearched(6) Then
                                                resourceVal1Home = resourceVal1Home + 1
                                            End If
                                            If Me.IsTechResearched(7) Then
                                                resourceVal1Home = resourceVal1Home + 3
                                            End If
                                        End If
                                    End If
                                    If .ResourceId = 5 Then
                                        resource = Me.resourceList.Item("ID" & .ResourceId)
                                        If resource.IsActive AndAlso Me.IsTechResearched(23) Then
                                            resourceVal0Home = resourceVal0Home + 2
                                        End If
                                    End If
                                    If building.Id = 2 AndAlso Me.IsTechResearched(19) Then
                                        resourceVal = resourceVal + 2
                                    ElseIf building.Id = 3 AndAlso Me.IsTechResearched(26) Then
                                        resourceVal = resourceVal + 2
                                    ElseIf building.Id = 6 AndAlso Me.IsTechResearched(52) Then
                                        resourceVal1Home = resourceVal1Home + 2
                                    End If
                                    ' For example, a neighbour with yields 0/2/1 adds 1 for
                                    ' yieldType 2 or 3 but nothing for 1.
                                    If yieldType = 1 And resourceVal > 0 Then
                                        ret = ret + 1
                                    ElseIf yieldType = 2 And resourceVal0Home > 0 Then
                                        ret = ret + 1
                                    ElseIf yieldType = 3 And resourceVal1Home > 0 Then
                                        ret = ret + 1
                                    End If
                                    Exit For
                                End If
                            End With
                        Next
                    End If
                End If
            Next
        Next

        CountAdjacentBonuses = ret

    End Function

    ''' <summary>
    ''' 改善計画を設定します
    ''' </summary>
    Public Sub MarkCellAssigned(ByVal blockId As Integer, ByVal blockX As Integer, ByVal blockY As Integer, ByVal assignId As Integer)

        ' Assigns the first cell at the given position to assignId and puts it at stage 2, the
        ' stage that GetPendingCells and CountPendingCells look for. Charge is left as it was.
        Dim tList As StatusRecord

        For Each tList In Me.blockImproveList 'リストのループ
            With tList
                If .BlockId = blockId And .BlockX = blockX And .BlockY = blockY Then
                    .AdventurerId = assignId
                    .Delay = 2
                    Exit For
                End If
            End With
        Next

    End Sub

    ''' <summary>
    ''' 割り当て中の改善のコレクションを返します
    ''' </summary>
    Public Function GetAssignedCells() As Collection

        ' Collects every nonzero AdventurerId, one single-cell row per assigned cell, in cell
        ' order.
        Dim itemLine As New Collection
        Dim tList As StatusRecord
        Dim pList As Helpers.SortRecord

        For Each tList In Me.blockImproveList 'リストのループ
            With tList
                If .AdventurerId > 0 Then
                    pList = New Helpers.SortRecord(0)
                    pList.SetCell(0, .AdventurerId)
                    itemLine.Add(pList)
                End If
            End With
        Next

        GetAssignedCells = itemLine

    End Function

    ''' <summary>
    ''' 計画中の改善の数を返します
    ''' </summary>
    Public Function CountPendingCells() As Integer

        ' Counts cells at stage 2, the same stage GetPendingCells lists.
        Dim itemNum As Integer = 0
        Dim tList As StatusRecord

        For Each tList In Me.blockImproveList 'リストのループ
            If tList.Delay = 2 Then
                itemNum = itemNum + 1
            End If
        Next

        CountPendingCells = itemNum

    End Function

    ''' <summary>
    ''' 建設中の改善の数を返します
    ''' </summary>
    Public Function CountBuildingCells() As Integer

        ' Counts cells under construction (stage 4), the ones CompleteImprovements counts down.
        Dim itemNum As Integer = 0
        Dim tList As StatusRecord

        For Each tList In Me.blockImproveList 'リストのループ
            If tList.Delay = 4 Then
                itemNum = itemNum + 1
            End If
        Next

        CountBuildingCells = itemNum

    End Function

    ''' <summary>
    ''' 完成した改善の数を返します
    ''' </summary>
    Public Function CountFinishedCells() As Integer

        ' Counts both built stages, 5 and 6, so the starting cell is included.
        Dim itemNum As Integer = 0
        Dim tList As StatusRecord

        For Each tList In Me.blockImproveList 'リストのループ
            If tList.Delay >= 5 Then
                itemNum = itemNum + 1
            End If
        Next

        CountFinishedCells = itemNum

    End Function

    ''' <summary>
    ''' 改善の産出量を取得します
    ''' </summary>
    Public Sub ComputeCellYield(ByVal blockId As Integer, ByVal blockX As Integer, ByVal blockY As Integer, ByRef nationPower As Integer, ByRef nation0Home As Integer, ByRef nation1Home As Integer)

        ' Computes the three yields of one cell into the ByRef outputs. The base is terrain plus
        ' active resource. Built cells (stage 5 or 6) then add building values, tech bonuses,
        ' adjacency bonuses and doublings, and finally the multipliers. Cells at any other stage
        ' return the plain base without multipliers. If no record matches the position, the
        ' outputs keep the caller's values.
        Dim tList As StatusRecord
        Dim terrain As EntryRecord
        Dim resource As TrackRecord
        Dim building As ShotRecord
        Dim bTmp As Boolean

        Dim addVar As Single
        Dim addVar2 As Single
        Dim addVar1 As Single

        For Each tList In Me.blockImproveList 'リストのループ
            With tList
                If .BlockId = blockId And .BlockX = blockX And .BlockY = blockY Then
                    terrain = Me.terrainList.Item("ID" & .Armor)
                    nationPower = terrain.Width
                    nation0Home = terrain.Height
                    nation1Home = terrain.Depth
                    ' A resource adds its values only while it is active. A ResourceId of 0 means
                    ' the cell has none.
                    If .ResourceId > 0 Then
                        resource = Me.resourceList.Item("ID" & .ResourceId)
                        If resource.IsActive Then
                            nationPower = nationPower + resource.Width
                            nation0Home = nation0Home + resource.Height
                            nation1Home = nation1Home + resource.Depth
                        End If
                    End If

                    bTmp = False
                    ' Stages 3 and 4 add nothing here, and stages 0–2 fall through as well. Only 5
                    ' and 6 set bTmp, which later decides whether multipliers apply.
                    Select Case .Delay
                        Case 3, 4
                        Case 5, 6
                            bTmp = True
                            building = Me.buildingList.Item("ID" & .BuildingId)
                            ' Buildings 1–7 are producers with tech and neighbour bonuses.
                            ' Buildings 8–13 are support buildings whose effect mostly reaches
                            ' their neighbours. Any other building ID adds nothing.
                            Select Case building.Id
                                Case 1, 2, 3, 4, 5, 6, 7
                                    nationPower = nationPower + building.Width
                                    nation0Home = nation0Home + building.Height
                                    nation1Home = nation1Home + building.Depth
                                    If building.Id = 5 And .ResourceId = 7 Then
                                        resource = Me.resourceList.Item("ID" & .ResourceId)
                                        If resource.IsActive Then
                                            If Me.IsTechResearched(6) Then
                                                nation1Home = nation1Home + 1
                                            End If
                                            If Me.IsTechResearched(7) Then
                                                nation1Home = nation1Home + 3
                                            End If
                                        End If
                                    End If
                                    ' Resource 5 adds +2 to the second yield once tech 23 is
                                    ' researched, whichever producer stands on it.
                                    If .ResourceId = 5 Then
                                        resource = Me.resourceList.Item("ID" & .ResourceId)
                                        If resource.IsActive AndAlso Me.IsTechResearched(23) Then
                                            nation0Home = nation0Home + 2
                                        End If
                                    End If
                                    If building.Id = 2 AndAlso Me.IsTechResearched(19) Then
                                        nationPower = nationPower + 2
                                    ElseIf building.Id = 3 AndAlso Me.IsTechResearched(26) Then
                                        nationPower = nationPower + 2
                                    ElseIf building.Id = 6 AndAlso Me.IsTechResearched(52) Then
                                        nation1Home = nation1Home + 2
                                    End If
                                    ' Finished buildings 10, 11 and 12 next to this cell add +1 to
                                    ' the first, second and third yield respectively, but only to
                                    ' a yield that is already positive.
                                    If nationPower > 0 AndAlso Me.HasAdjacentBuilding(blockId, blockX, blockY, 10) Then
                                        nationPower = nationPower + 1
                                    End If
                                    If nation0Home > 0 AndAlso Me.HasAdjacentBuilding(blockId, blockX, blockY, 11) Then
                                        nation0Home = nation0Home + 1
                                    End If
                                    If nation1Home > 0 AndAlso Me.HasAdjacentBuilding(blockId, blockX, blockY, 12) Then
                                        nation1Home = nation1Home + 1
                                    End If
                                    ' Doubling comes after all the additions above. For example,
                                    ' terrain 2, building 2 adding 1, tech 19 adding 2 and an
                                    ' adjacent building 10 adding 1 give 6, which an adjacent
                                    ' building 8 doubles to 12.
                                    If building.Id = 2 AndAlso Me.HasAdjacentBuilding(blockId, blockX, blockY, 8) Then
                                        nationPower = nationPower * 2
                                    ElseIf building.Id = 5 AndAlso Me.HasAdjacentBuilding(blockId, blockX, blockY, 9) Then
                                        nation0Home = nation0Home * 2
                                    End If
                                Case 8, 9, 10, 11, 12, 13
                                    nationPower = nationPower + building.Width
                                    nation0Home = nation0Home + building.Height
                                    nation1Home = nation1Home + building.Depth
                                    ' Buildings 10–12 add to their own third yield the number of
                                    ' finished neighbours whose first, second or third yield (by
                                    ' building) is positive, as computed by CountAdjacentBonuses.
                                    If building.Id = 10 Then
                                        nation1Home = nation1Home + Me.CountAdjacentBonuses(blockId, blockX, blockY, 1)
                                    ElseIf building.Id = 11 Then
                                        nation1Home = nation1Home + Me.CountAdjacentBonuses(blockId, blockX, blockY, 2)
                                    ElseIf building.Id = 12 Then
                                        nation1Home = nation1Home + Me.CountAdjacentBonuses(blockId, blockX, blockY, 3)
                                    End If
                            End Select
                    End Select

                    ' The multipliers start at 1 and grow by additive steps: a finished building
                    ' 13 nearby gives +0.5 to all three; techs 20 and 21 give +0.5 and +1 to the
                    ' first yield; techs 10 and 11 do the same for the second; techs 37 and 38
                    ' give +0.5 each to the third.
                    addVar = 1
                    addVar2 = 1
                    addVar1 = 1
                    If Me.HasAdjacentBuilding(blockId, blockX, blockY, 13) Then
                        addVar = addVar + 0.5
                        addVar2 = addVar2 + 0.5
                        addVar1 = addVar1 + 0.5
                    End If
                    If Me.IsTechResearched(10) Then
                        addVar2 = addVar2 + 0.5
                    End If
                    If Me.IsTechResearched(11) Then
                        addVar2 = addVar2 + 1
                    End If
                    If Me.IsTechResearched(20) Then
                        addVar = addVar + 0.5
                    End If
                    If Me.IsTechResearched(21) Then
                        addVar = addVar + 1
                    End If
                    If Me.IsTechResearched(37) Then
                        addVar1 = addVar1 + 0.5
                    End If
                    If Me.IsTechResearched(38) Then
                        addVar1 = addVar1 + 0.5
                    End If

                    ' The multipliers are computed for every matching cell but applied only to
                    ' built ones. Other stages leave here with their plain values.
                    If bTmp = False Then
                        Exit For
                    End If

                    ' Fix truncates toward zero. For example, a first yield of 12 with techs 20
                    ' and 21 becomes 12 × 2.5 = 30, and 7 × 1.5 = 10.5 becomes 10.
                    nationPower = CInt(Fix(nationPower * addVar))
                    nation0Home = CInt(Fix(nation0Home * addVar2))
                    nation1Home = CInt(Fix(nation1Home * addVar1))
                    Exit For
                End If
            End With
        Next

    End Sub

    ''' <summary>
    ''' 改善の指定された値を返します
    ''' </summary>
    Public Function GetCellBonus(ByVal blockId As Integer, ByVal blockX As Integer, ByVal blockY As Integer, ByVal improveType As StatusRecord.StatusField) As Integer

        ' Returns the chosen status field of the cell, or 0 when no cell is at that position.
        Dim tList As StatusRecord
        Dim resource As TrackRecord
        Dim returnMap As Integer = 0

        For Each tList In Me.blockImproveList 'リストのループ
            With tList
                If .BlockId = blockId And .BlockX = blockX And .BlockY = blockY Then
                    returnMap = .GetStatus(improveType)
                    ' Only field 5 gets extra handling. When it holds a positive value, that value
                    ' is treated as a resource ID and reported only while the resource is active.
                    If improveType <> 5 Or returnMap <= 0 Then
                        Exit For
                    End If
                    ' A value in field 5 with no loaded resource of that ID makes Collection.Item
                    ' raise.
                    resource = Me.resourceList.Item("ID" & returnMap)
                    If resource.IsActive = False Then
                        returnMap = 0
                    End If
                    Exit For
                End If
            End With
        Next

        GetCellBonus = returnMap

    End Function

    ''' <summary>
    ''' マスの地形名を返します
    ''' </summary>
    ''' <param name="item">対象マスID</param>
    Public Function GetTerrainName(ByVal item As Integer) As String

        ' Maps the tile's Width (1–6) to a terrain label. Any other Width, or an unknown tile,
        ' gives an empty string. There is no Exit For, so the last tile with that Id wins.
        Dim tList As ItemRecord
        Dim ret As String = ""

        For Each tList In Me.blockList 'リストのループ
            With tList
                If .Id = item Then
                    Select Case .Width
                        Case 1 : ret = "平原"
                        Case 2 : ret = "草原"
                        Case 3 : ret = "海岸"
                        Case 4 : ret = "の森"
                        Case 5 : ret = "丘陵"
                        Case 6 : ret = "山"
                    End Select
                End If
            End With
        Next

        GetTerrainName = ret

    End Function

    ''' <summary>
    ''' 上下左右に隣接する未開放の改善を開放します
    ''' </summary>
    Public Sub ActivateNeighbors(ByVal blockId As Integer, ByVal blockX As Integer, ByVal blockY As Integer)

        ' Opens the up to four orthogonal neighbours of a cell in the same block, clipped to the 5
        ' × 8 grid, by moving those at stage 0 to stage 1. Neighbours already past stage 0 are
        ' left unchanged, so repeated calls cannot push a cell backward.
        Dim i As Integer
        Dim j As Integer
        Dim tList As StatusRecord

        For i = blockX - 1 To blockX + 1
            For j = blockY - 1 To blockY + 1
                ' Requiring i = blockX or j = blockY drops the diagonals, and the next test drops
                ' the centre. For example, (3, 4) opens (2, 4), (4, 4), (3, 3) and (3, 5).
                If i = blockX Or j = blockY Then
                    If i <> blockX Or j <> blockY Then
                        If i > 0 And i <= 5 And j > 0 And j <= 8 Then
                            For Each tList In Me.blockImproveList 'リストのループ
                                With tList
                                    If .BlockId = blockId And .BlockX = i And .BlockY = j Then
                                        If .Delay <> 0 Then
                                            Exit For
                                        End If
                                        .Delay = 1
                                        Exit For
                                    End If
                                End With
                            Next
                        End If
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' ゲームの状態を初期化します
    ''' </summary>
    Public Sub AdvanceTurn()

        ' Starts a new game on data that has already been loaded. It rerolls every cell's terrain,
        ' resource and exploration cost, hides all blocks except block 1, wires the edge links
        ' between blocks, places the starting building, and resets resources, techs, the research
        ' queue and buildings. The cell loop reads blockList and terrainList by key, so the tile
        ' and terrain sections must be loaded before this call.
        Dim sList As StatusRecord
        Dim tile As ItemRecord
        Dim terrain As EntryRecord
        Dim rand As Integer
        Dim bX As Integer
        Dim bY As Integer

        '改善の資源を設定
        For Each sList In Me.blockImproveList 'リストのループ
            With sList
                ' ResetStatus runs before any field is rolled, so nothing from the previous game
                ' survives in the fields set below.
                .ResetStatus()
                ' One roll per cell drives the terrain choice, the first resource check and the
                ' cost variation together. A second, separate roll drives the rarer resource
                ' check.
                rand = Helpers.NextRandom(1, 100)
                tile = Me.blockList.Item("ID" & .BlockId)
                ' The tile's Width sets the block type, and each type has its own terrain weights.
                ' For plains, a roll of 1–40 gives terrain 1, 41–75 gives 2, 76–88 gives 3, 89–95
                ' gives 4 and the rest give 5. A roll of 80 therefore gives terrain 3.
                Select Case tile.Width
                    Case 1 '平原
                        If rand <= 40 Then
                            .Armor = 1
                        ElseIf rand <= 75 Then
                            .Armor = 2
                        ElseIf rand <= 88 Then
                            .Armor = 3
                        ElseIf rand <= 95 Then
                            .Armor = 4
                        Else
                            .Armor = 5
                        End If
                    Case 2 '草原
                        If rand <= 60 Then
                            .Armor = 1
                        ElseIf rand <= 80 Then
                            .Armor = 2
                        ElseIf rand <= 90 Then
                            .Armor = 5
                        Else
                            .Armor = 3
                        End If
                    Case 3 '海岸
                        ' Coastal blocks ignore the roll: column 1 gets terrain 8 and every other
                        ' column gets terrain 7.
                        If .BlockX = 1 Then
                            .Armor = 8
                        Else
                            .Armor = 7
                        End If
                    Case 4 '森
                        If rand <= 50 Then
                            .Armor = 3
                        ElseIf rand <= 65 Then
                            .Armor = 1
                        ElseIf rand <= 80 Then
                            .Armor = 2
                        ElseIf rand <= 90 Then
                            .Armor = 4
                        Else
                            .Armor = 5
                        End If
                    Case 5 '丘陵
                        If rand <= 50 Then
                            .Armor = 4
                        ElseIf rand <= 65 Then
                            .Armor = 2
                        ElseIf rand <= 80 Then
                            .Armor = 3
                        ElseIf rand <= 95 Then
                            .Armor = 1
                        Else
                            .Armor = 5
                        End If
                    Case 6 '山
                        If rand <= 70 Then
                            .Armor = 6
                        ElseIf rand <= 80 Then
                            .Armor = 3
                        ElseIf rand <= 90 Then
                            .Armor = 4
                        Else
                            .Armor = 5
                        End If
                End Select
                ' terrainList must hold every terrain ID 1–8 that can be rolled above, or
                ' Collection.Item raises.
                terrain = Me.terrainList.Item("ID" & .Armor)
                ' A roll divisible by 5 (20% of 1–100) places the terrain's OffsetX resource. The
                ' independent roll below, divisible by 12, places OffsetY and overrides the first
                ' when both hit.
                If rand Mod 5 = 0 Then
                    .ResourceId = terrain.OffsetX
                End If
                If Helpers.NextRandom(1, 100) Mod 12 = 0 Then
                    .ResourceId = terrain.OffsetY
                End If
                ' The exploration cost varies around the tile's Height by rand/200. An even roll
                ' raises it and an odd roll lowers it. For example, Height 40 with roll 30 gives
                ' 40 × 1.15 = 46, and with roll 31 gives 33.8, which CInt rounds to 34.
                If rand Mod 2 = 0 Then
                    .MaxCharge = CInt(tile.Height * (1 + rand / 200))
                Else
                    .MaxCharge = CInt(tile.Height * (1 - rand / 200))
                End If
            End With
        Next

        Dim tList As ItemRecord

        '可視化状態を初期化
        For Each tList In Me.blockList 'リストのループ
            With tList
                ' Only block 1 starts visible; every other block must be reached through an edge
                ' link.
                If .Id <> 1 Then
                    .IsEnabled = False
                Else
                    .IsEnabled = True
                End If
                '隣接マスへの接続を設定
                If .Depth > 0 Then
                    ' A positive Depth links this block to block Depth through a random cell in
                    ' column 1 (rows 2–7 requested). OffsetX uses column 5, OffsetY row 1 and Rank
                    ' row 8. AdvanceCellProgress follows these links and looks for the reverse
                    ' link to open the arrival cell.
                    bX = 1
                    bY = Helpers.NextRandom(2, 7)
                    Me.SetCellTimer(.Id, bX, bY, .Depth)
                End If
                If .OffsetX > 0 Then
                    bX = 5
                    bY = Helpers.NextRandom(2, 7)
                    Me.SetCellTimer(.Id, bX, bY, .OffsetX)
                End If
                If .OffsetY > 0 Then
                    bX = Helpers.NextRandom(1, 5)
                    bY = 1
                    Me.SetCellTimer(.Id, bX, bY, .OffsetY)
                End If
                If .Rank > 0 Then
                    bX = Helpers.NextRandom(1, 5)
                    bY = 8
                    Me.SetCellTimer(.Id, bX, bY, .Rank)
                End If
            End With
        Next

        '初期の改善を設定
        For Each sList In Me.blockImproveList 'リストのループ
            With sList
                ' The starting cell at (3, 4) of block 1 is fixed: terrain 1, no resource,
                ' building 13 at stage 6, with its four neighbours opened. Its building 13 gives
                ' neighbouring cells the +0.5 multiplier in ComputeCellYield.
                If .BlockId = 1 And .BlockX = 3 And .BlockY = 4 Then
                    .Armor = 1
                    .ResourceId = 0
                    .BuildingId = 13
                    .Delay = 6
                    Me.ActivateNeighbors(.BlockId, .BlockX, .BlockY)
                    Exit For
                End If
            End With
        Next

        Dim uList As TrackRecord
        Dim techItem As LimitedSession
        Dim qList As Helpers.SortRecord
        Dim bList As ShotRecord

        ' Resources, techs and buildings are reset only after the cells are rolled. The cell loop
        ' reads only their IDs and offsets, not their state.
        For Each uList In Me.resourceList
            uList.Reset()
        Next

        For Each techItem In Me.techList
            techItem.Reset()
        Next

        ' Removes every queued entry by its "ID" key, leaving the research queue empty.
        For Each qList In Me.techQueueList
            Me.techQueueList.Remove("ID" & qList.GetCell(0))
        Next

        For Each bList In Me.buildingList
            bList.Reset()
        Next

    End Sub

    ''' <summary>
    ''' 改善の接続先マスを設定します
    ''' </summary>
    Private Sub SetCellTimer(ByVal blockId As Integer, ByVal blockX As Integer, ByVal blockY As Integer, ByVal targetBlockId As Integer)

        ' Puts the target block ID into the Timer of the first cell at the given position. An
        ' existing link on that cell is overwritten, so if two edges pick the same corner cell,
        ' the later call wins.
        Dim tList As StatusRecord

        For Each tList In Me.blockImproveList 'リストのループ
            With tList
                If .BlockId = blockId And .BlockX = blockX And .BlockY = blockY Then
                    .Timer = targetBlockId
                    Exit For
                End If
            End With
        Next

    End Sub

    ''' <summary>
    ''' マス情報を返します
    ''' </summary>
    ''' <param name="item">対象マスID</param>
    Public Function GetTileDescription(ByVal item As Integer) As String

        Dim tList As ItemRecord
        Dim ret As String

        ' Keyed lookup; an unknown ID makes Collection.Item raise instead of returning an empty
        ' value.
        tList = Me.blockList.Item("ID" & item)
        ret = tList.Name

        GetTileDescription = ret

    End Function

    ''' <summary>
    ''' マスの分類を返します
    ''' </summary>
    ''' <param name="item">対象マスID</param>
    Public Function GetTileCategory(ByVal item As Integer) As String

        Dim tList As ItemRecord
        Dim ret As String

        ' Keyed lookup like GetTileDescription; an unknown ID raises.
        tList = Me.blockList.Item("ID" & item)
        ret = tList.Tag

        GetTileCategory = ret

    End Function

    ''' <summary>
    ''' マスは可視化されているかを返します
    ''' </summary>
    ''' <param name="item">対象マスID</param>
    Public Function IsTileRevealed(ByVal item As Integer) As Boolean

        Dim tList As ItemRecord
        Dim ret As Boolean

        ' Keyed lookup; an unknown ID raises, which is why AdvanceCellProgress relies on the link
        ' targets being loaded blocks.
        tList = Me.blockList.Item("ID" & item)
        ret = tList.IsEnabled

        IsTileRevealed = ret

    End Function

    ''' <summary>
    ''' 科学が研究予定にあるかを返します
    ''' </summary>
    Private Function IsTechQueued(ByVal techId As Integer) As Boolean

        ' IDs below 1 are treated as "no tech" and are never reported as queued.
        Dim ret As Boolean = False
        Dim pList As Helpers.SortRecord

        If techId >= 1 Then
            For Each pList In Me.techQueueList 'リストのループ
                If CInt(pList.GetCell(0)) = techId Then
                    ret = True
                    Exit For
                End If
            Next
        End If

        IsTechQueued = ret

    End Function

    ''' <summary>
    ''' 科学を研究予定から外します
    ''' </summary>
    Private Sub RemoveQueuedTech(ByVal techId As Integer)

        ' Removes by the "ID" key only after a linear scan confirms the entry, so an ID that is
        ' not queued does nothing.
        Dim pList As Helpers.SortRecord

        For Each pList In Me.techQueueList 'リストのループ
            If CInt(pList.GetCell(0)) = techId Then
                Me.techQueueList.Remove("ID" & techId)
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' 科学をリストに追加します(重複は追加しません)
    ''' </summary>
    Private Sub AddToRemovedList(ByVal techId As Integer, ByRef targetList As Collection)

        ' Adds techId as a single-cell entry keyed "ID" & techId unless it is already present.
        ' This keeps Collection.Add from raising on a duplicate key.
        Dim found As Boolean = False
        Dim pList As Helpers.SortRecord

        For Each pList In targetList 'リストのループ
            If CInt(pList.GetCell(0)) = techId Then
                found = True
                Exit For
            End If
        Next

        If Not found Then
            Dim newList As New Helpers.SortRecord(0)
            newList.SetCell(0, techId)
            targetList.Add(newList, "ID" & techId)
        End If

    End Sub

    ''' <summary>
    ''' 外した科学を前提とする科学を研究予定から外します
    ''' </summary>
    Private Sub RemoveDependentTechs(ByRef removeList As Collection)

        ' Removes from the queue every tech that depends, directly or through a chain, on a tech
        ' in removeList. A tech depends on another when its MinCount or Bonus field holds that
        ' tech's ID, the same two fields CollectPrerequisites follows. Each round processes and
        ' empties the current removeList and collects newly removed techs for the next round.
        ' Recursion stops when a round finds no more dependents.
        Dim foundList As New Collection
        Dim pList As Helpers.SortRecord
        Dim qList As Helpers.SortRecord
        Dim tech As LimitedSession
        Dim fList As Helpers.SortRecord

        ' Example: with A, B and C queued, B requiring A and C requiring B, dequeuing A removes B
        ' in the first round and C in the second, and the third round finds nothing and stops.
        For Each pList In removeList 'リストのループ
            For Each qList In Me.techQueueList 'リストのループ
                tech = Me.techList.Item("ID" & qList.GetCell(0))
                If tech.MinCount = CInt(pList.GetCell(0)) Then
                    Me.RemoveQueuedTech(tech.Id)
                    Me.AddToRemovedList(tech.Id, foundList)
                End If
                If tech.Bonus = CInt(pList.GetCell(0)) Then
                    Me.RemoveQueuedTech(tech.Id)
                    Me.AddToRemovedList(tech.Id, foundList)
                End If
            Next
            ' Each processed entry is removed from removeList, so the techs gathered in foundList
            ' become the only contents for the next round.
            removeList.Remove("ID" & pList.GetCell(0))
        Next

        For Each fList In foundList
            Me.AddToRemovedList(CInt(fList.GetCell(0)), removeList)
        Next

        ' Only techs removed in this round make up the next round, which limits the depth to the
        ' length of the longest dependency chain.
        If removeList.Count > 0 Then
            Me.RemoveDependentTechs(removeList)
        End If

    End Sub

    ''' <summary>
    ''' 科学を研究予定から外します(前提としている科学も外します)
    ''' </summary>
    Public Sub DequeueTech(ByVal techId As Integer)

        ' Does nothing unless techId is queued. Otherwise the tech is removed and then everything
        ' in the queue that depends on it is removed too, so no queued tech is left waiting on a
        ' missing prerequisite.
        Dim pList As Helpers.SortRecord
        Dim removeList As New Collection

        If Me.IsTechQueued(techId) Then
            Me.RemoveQueuedTech(techId)
            pList = New Helpers.SortRecord(0)
            pList.SetCell(0, techId)
            removeList.Add(pList, "ID" & techId)
            Me.RemoveDependentTechs(removeList)
        End If

    End Sub

    ''' <summary>
    ''' 科学を研究予定に追加できるかを返します
    ''' </summary>
    Private Function CanQueueTech(ByVal techId As Integer) As Boolean

        ' A tech can be queued only when its ID is 1 or more, it is not yet researched
        ' (IsExhausted) and it is not already queued. ID 0 is how the prerequisite fields mark
        ' "none", so CollectPrerequisites skips it through this check.
        Dim ret As Boolean = False
        Dim found As Boolean = False
        Dim tech As LimitedSession
        Dim pList As Helpers.SortRecord

        If techId >= 1 Then
            tech = Me.techList.Item("ID" & techId)
            If Not tech.IsExhausted Then
                For Each pList In Me.techQueueList 'リストのループ
                    If CInt(pList.GetCell(0)) = techId Then
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then
                    ret = True
                End If
            End If
        End If

        CanQueueTech = ret

    End Function

    ''' <summary>
    ''' 科学を追加待ちリストに追加します(重複は追加しません)
    ''' </summary>
    Private Sub AddToPendingList(ByVal techId As Integer, ByRef targetList As Collection)

        ' Same de-duplicating add as AddToRemovedList, used for the list of prerequisites to
        ' process next.
        Dim found As Boolean = False
        Dim pList As Helpers.SortRecord

        For Each pList In targetList 'リストのループ
            If CInt(pList.GetCell(0)) = techId Then
                found = True
                Exit For
            End If
        Next

        If Not found Then
            Dim newList As New Helpers.SortRecord(0)
            newList.SetCell(0, techId)
            targetList.Add(newList, "ID" & techId)
        End If

    End Sub

    ''' <summary>
    ''' 前提となる科学を先に研究する順で集めます
    ''' </summary>
    Private Sub CollectPrerequisites(ByRef pendingList As Collection, ByRef orderList As Collection)

        ' Walks the prerequisite tree one level per call. Each pending tech is inserted at the
        ' front of orderList, and its queueable prerequisites (MinCount and Bonus) are gathered
        ' for the next level. Deeper prerequisites are inserted later and so land ahead of what
        ' needs them. A tech already in orderList keeps its first position.
        Dim nextList As New Collection
        Dim found As Boolean = False
        Dim pList As Helpers.SortRecord
        Dim oList As Helpers.SortRecord
        Dim tech As LimitedSession

        For Each pList In pendingList 'リストのループ
            tech = Me.techList.Item("ID" & pList.GetCell(0))
            ' Prerequisites that are researched, already queued or 0 are skipped, so only missing
            ' steps are added.
            If Me.CanQueueTech(tech.MinCount) Then
                Me.AddToPendingList(tech.MinCount, nextList)
            End If
            If Me.CanQueueTech(tech.Bonus) Then
                Me.AddToPendingList(tech.Bonus, nextList)
            End If
            If orderList.Count = 0 Then
                orderList.Add(pList, "ID" & pList.GetCell(0))
            Else
                found = False
                For Each oList In orderList 'リストのループ
                    If oList.GetCell(0) = pList.GetCell(0) Then
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then
                    ' Before:=1 puts the entry at the front. For example, QueueTech(C) where C
                    ' needs B and B needs A builds [C], then [B, C], then [A, B, C].
                    orderList.Add(pList, "ID" & pList.GetCell(0), 1)
                End If
            End If
            ' Each pending entry is removed after handling, and the recursion continues only while
            ' a new level was found.
            pendingList.Remove("ID" & pList.GetCell(0))
        Next

        If nextList.Count > 0 Then
            Me.CollectPrerequisites(nextList, orderList)
        End If

    End Sub

    ''' <summary>
    ''' 科学を研究予定の最後に追加します
    ''' </summary>
    Private Sub EnqueueTech(ByVal techId As Integer)

        Dim pList As Helpers.SortRecord
        Dim tech As LimitedSession = Me.techList.Item("ID" & techId)

        pList = New Helpers.SortRecord(0)
        pList.SetCell(0, techId)
        ' Appends to the end of the queue with key "ID" & techId. A duplicate key would make
        ' Collection.Add raise, which CanQueueTech is used to prevent.
        Me.techQueueList.Add(pList, "ID" & techId)

    End Sub

    ''' <summary>
    ''' 科学を研究予定に追加します(前提となる科学も追加します)
    ''' </summary>
    Public Sub QueueTech(ByVal techId As Integer)

        ' Queues techId together with every prerequisite it still lacks, prerequisites first.
        ' Nothing happens when the tech itself cannot be queued (already researched, already
        ' queued, or ID below 1).
        Dim pendingList As New Collection
        Dim orderList As New Collection
        Dim pList As Helpers.SortRecord
        Dim oList As Helpers.SortRecord

        If Me.CanQueueTech(techId) Then
            pList = New Helpers.SortRecord(0)
            pList.SetCell(0, techId)
            pendingList.Add(pList, "ID" & techId)
            Me.CollectPrerequisites(pendingList, orderList)
            ' orderList already runs from deepest prerequisite to techId, so appending in this
            ' order keeps the queue runnable from the front by ConsumeQueuedTech.
            For Each oList In orderList 'リストのループ
                Me.EnqueueTech(CInt(oList.GetCell(0)))
            Next
        End If

    End Sub

    ''' <summary>
    ''' 科学が研究予定にあるかを返します
    ''' </summary>
    Private Function ContainsQueuedTech(ByVal techId As Integer) As Boolean

        ' Linear scan for techId in the queue; unlike IsTechQueued, it does not reject IDs below
        ' 1.
        Dim ret As Boolean = False
        Dim pList As Helpers.SortRecord

        For Each pList In Me.techQueueList 'リストのループ
            If CInt(pList.GetCell(0)) = techId Then
                ret = True
                Exit For
            End If
        Next

        ContainsQueuedTech = ret

    End Function

    ''' <summary>
    ''' 科学の状態を返します(3:研究済み、1:研究予定、0:その他)
    ''' </summary>
    Public Function GetTechStatus(ByVal techId As Integer) As Integer

        ' A researched tech reports 3 even if it is still queued, a queued one reports 1, and
        ' anything else reports 0. An unknown ID makes Collection.Item raise.
        Dim tech As LimitedSession
        Dim ret As Integer = 0

        tech = Me.techList.Item("ID" & techId)
        If tech.IsExhausted Then
            ret = 3
        ElseIf Me.ContainsQueuedTech(techId) Then
            ret = 1
        End If

        GetTechStatus = ret

    End Function

    ''' <summary>
    ''' 研究予定の一覧を返します
    ''' </summary>
    Public Function GetQueueSummary() As String

        ' Joins the queued tech names in queue order with "⇒". For example, a queue of A and B
        ' gives "A⇒B".
        Dim ret As String = ""
        Dim pList As Helpers.SortRecord

        For Each pList In Me.techQueueList 'リストのループ
            ret = ret & Me.GetTechName(CInt(pList.GetCell(0))) & "⇒"
        Next

        If ret <> "" Then
            ' Removes the single trailing "⇒" left by the loop; an empty queue stays empty.
            ret = ret.Substring(0, ret.Length - 1)
        End If

        GetQueueSummary = ret

    End Function

    ''' <summary>
    ''' 研究予定の先頭の科学IDを返します
    ''' </summary>
    Public Function GetFirstQueuedTech() As Integer

        ' The loop exits after the first entry, giving the head of the queue, or 0 when the queue
        ' is empty.
        Dim ret As Integer = 0
        Dim pList As Helpers.SortRecord

        For Each pList In Me.techQueueList 'リストのループ
            ret = CInt(pList.GetCell(0))
            Exit For
        Next

        GetFirstQueuedTech = ret

    End Function

    ''' <summary>
    ''' 科学の名前を返します
    ''' </summary>
    Public Function GetTechName(ByVal techId As Integer) As String

        ' First tech with a matching Id; an unknown ID gives an empty string.
        Dim ret As String = ""
        Dim tList As LimitedSession

        For Each tList In Me.techList 'リストのループ
            With tList
                If .Id = techId Then
                    ret = .Name
                    Exit For
                End If
            End With
        Next

        GetTechName = ret

    End Function

    ''' <summary>
    ''' 科学のコストを取得します
    ''' </summary>
    Public Sub GetTechCost(ByVal techId As Integer, ByRef cost1 As Integer, ByRef cost2 As Integer)

        ' The two ByRef values are written only for a known tech; for an unknown ID they keep
        ' whatever the caller passed.
        Dim tList As LimitedSession

        For Each tList In Me.techList 'リストのループ
            With tList
                If .Id = techId Then
                    cost1 = .Priority
                    cost2 = .Weight
                    Exit For
                End If
            End With
        Next

    End Sub

    ''' <summary>
    ''' 科学が研究済みかを返します
    ''' </summary>
    Public Function IsTechResearched(ByVal techId As Integer) As Boolean

        ' Scans instead of using the keyed lookup, so an unknown ID returns False instead of
        ' raising. ComputeCellYield and CountAdjacentBonuses call this for fixed tech IDs.
        Dim ret As Boolean = False
        Dim tList As LimitedSession

        For Each tList In Me.techList 'リストのループ
            With tList
                If .Id = techId Then
                    ret = .IsExhausted
                    Exit For
                End If
            End With
        Next

        IsTechResearched = ret

    End Function

    ''' <summary>
    ''' 科学の指定された値を返します
    ''' </summary>
    Public Function GetTechEffect(ByVal techId As Integer, ByVal effectType As LimitedSession.LimitedField) As Integer

        ' Returns GetValue(effectType) of the first tech with that Id, or 0 for an unknown ID.
        Dim ret As Integer = 0
        Dim tList As LimitedSession

        For Each tList In Me.techList 'リストのループ
            If tList.Id = techId Then
                ret = tList.GetValue(effectType)
                Exit For
            End If
        Next

        GetTechEffect = ret

    End Function

#Region "ファイル読み込み関連"

    ''' <summary>
    ''' 種類に応じたデータを読み込みます
    ''' </summary>
    ''' <param name="sectionType">データの種類</param>
    ''' <param name="item">対象文字列</param>
    Public Sub LoadDataSection(ByVal sectionType As Integer, ByRef item As String)

        ' Sends a data section to its loader by type number: 0 tiles, 1 terrain, 2 resources, 3
        ' buildings, 4 building requirements, 10 nations, 11 techs. Any other number is ignored.
        ' Each loader appends to its collection, so loading the same section twice raises on the
        ' first duplicate key.
        Select Case sectionType
            Case 0
                Me.LoadTileLines(item)
            Case 1
                Me.LoadTerrainLines(item)
            Case 2
                Me.LoadResourceLines(item)
            Case 3
                Me.LoadBuildingLines(item)
            Case 4
                Me.LoadRequirementLines(item)
            Case 10
                Me.LoadNationLines(item)
            Case 11
                Me.LoadTechLines(item)
        End Select

    End Sub

    ''' <summary>
    ''' 科学情報を読み込みます
    ''' </summary>
    ''' <param name="item">対象文字列</param>
    Private Sub LoadTechLines(ByVal item As String)

        ' CRLF is collapsed to CR and the text is then split on CR. Files with bare CR or CRLF
        ' endings give one entry per line, while bare LF endings are not split.
        Dim line As String = item.Replace(vbCrLf, vbCr)
        Dim lineValue() As String
        Dim i As Integer
        Dim tList3 As LimitedSession

        lineValue = line.Split(Chr(13))

        For i = 1 To lineValue.Count

            ' Blank entries, such as the one after a final line break, are skipped. Each other
            ' line becomes one tech keyed "ID" & Id, which the keyed lookups elsewhere depend on.
            If lineValue(i - 1) <> "" Then
                tList3 = New LimitedSession()
                tList3.Parse(lineValue(i - 1))
                ' A second line with the same Id makes Collection.Add raise, which stops the load
                ' partway through.
                Me.techList.Add(tList3, "ID" & tList3.Id)
                tList3 = Nothing
            End If

        Next

    End Sub

    ''' <summary>
    ''' 国情報を読み込みます
    ''' </summary>
    ''' <param name="item">対象文字列</param>
    Private Sub LoadNationLines(ByVal item As String)

        Dim line As String = item.Replace(vbCrLf, vbCr)
        Dim lineValue() As String
        Dim i As Integer
        Dim tList3 As LabeledRecord

        lineValue = line.Split(Chr(13))

        For i = 1 To lineValue.Count

            If lineValue(i - 1) <> "" Then
                tList3 = New LabeledRecord()
                tList3.Parse(lineValue(i - 1))
                ' Nations are keyed "ID" & Index, but the lookups in this class scan the list and
                ' match Index, so the key only guards against duplicates.
                Me.nationList.Add(tList3, "ID" & tList3.Index)
                tList3 = Nothing
            End If

        Next

    End Sub

    ''' <summary>
    ''' 施設の必要条件を読み込みます
    ''' </summary>
    ''' <param name="item">対象文字列</param>
    Private Sub LoadRequirementLines(ByVal item As String)

        Dim line As String = item.Replace(vbCrLf, vbCr)
        Dim lineValue() As String
        Dim i As Integer
        Dim tList3 As FlagSet

        lineValue = line.Split(Chr(13))

        For i = 1 To lineValue.Count

            If lineValue(i - 1) <> "" Then
                tList3 = New FlagSet()
                tList3.Parse(lineValue(i - 1))
                ' Requirement records are keyed by Counter, the building ID they belong to, so
                ' each building can have only one record. The lookups here scan and match Counter.
                Me.buildingRequireList.Add(tList3, "ID" & tList3.Counter)
                tList3 = Nothing
            End If

        Next

    End Sub

    ''' <summary>
    ''' 施設情報を読み込みます
    ''' </summary>
    ''' <param name="item">対象文字列</param>
    Private Sub LoadBuildingLines(ByVal item As String)

        Dim line As String = item.Replace(vbCrLf, vbCr)
        Dim lineValue() As String
        Dim i As Integer
        Dim tList3 As ShotRecord

        lineValue = line.Split(Chr(13))

        For i = 1 To lineValue.Count

            If lineValue(i - 1) <> "" Then
                tList3 = New ShotRecord()
                tList3.Parse(lineValue(i - 1))
                ' Buildings are keyed "ID" & Id, which AssignBuilding, ComputeCellYield and
                ' CountAdjacentBonuses use for direct lookup.
                Me.buildingList.Add(tList3, "ID" & tList3.Id)
                tList3 = Nothing
            End If

        Next

    End Sub

    ''' <summary>
    ''' 資源情報を読み込みます
    ''' </summary>
    ''' <param name="item">対象文字列</param>
    Private Sub LoadResourceLines(ByVal item As String)

        Dim line As String = item.Replace(vbCrLf, vbCr)
        Dim lineValue() As String
        Dim i As Integer
        Dim tList3 As TrackRecord

        lineValue = line.Split(Chr(13))

        For i = 1 To lineValue.Count

            If lineValue(i - 1) <> "" Then
                tList3 = New TrackRecord()
                tList3.Parse(lineValue(i - 1))
                ' Resources are keyed by Id, the same ID cells store in ResourceId and the save
                ' format lists in section 2.
                Me.resourceList.Add(tList3, "ID" & tList3.Id)
                tList3 = Nothing
            End If

        Next

    End Sub

    ''' <summary>
    ''' 地形情報を読み込みます
    ''' </summary>
    ''' <param name="item">対象文字列</param>
    Private Sub LoadTerrainLines(ByVal item As String)

        Dim line As String = item.Replace(vbCrLf, vbCr)
        Dim lineValue() As String
        Dim i As Integer
        Dim tList3 As EntryRecord

        lineValue = line.Split(Chr(13))

        For i = 1 To lineValue.Count

            If lineValue(i - 1) <> "" Then
                tList3 = New EntryRecord()
                tList3.Parse(lineValue(i - 1))
                ' Terrain entries are keyed by Id. AdvanceTurn looks up the rolled terrain IDs
                ' 1–8, so all of them must be present.
                Me.terrainList.Add(tList3, "ID" & tList3.Id)
                tList3 = Nothing
            End If

        Next

    End Sub

    ''' <summary>
    ''' マス情報を読み込みます
    ''' </summary>
    ''' <param name="item">対象文字列</param>
    Private Sub LoadTileLines(ByVal item As String)

        Dim line As String = item.Replace(vbCrLf, vbCr)
        Dim lineValue() As String
        Dim i As Integer
        Dim tList3 As ItemRecord

        lineValue = line.Split(Chr(13))

        For i = 1 To lineValue.Count

            If lineValue(i - 1) <> "" Then
                tList3 = New ItemRecord()
                tList3.Parse(lineValue(i - 1))
                ' Tiles are keyed by Id. AdvanceTurn, IsTileRevealed and AdvanceCellProgress all
                ' look tiles up by key.
                Me.blockList.Add(tList3, "ID" & tList3.Id)
                tList3 = Nothing
            End If

        Next

    End Sub

#End Region

End Class
