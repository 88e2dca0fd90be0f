''' <summary>
''' Holds two kinds of data: static tables of recipes, areas, growth tables, items and monsters,
''' loaded through LoadDataSection, and the run state of adventurers, a crafting queue and two
''' counters, which SaveState and LoadState turn into slash-delimited text and back. Every
''' collection is keyed by "ID" plus a number. Keyed lookups throw on a missing key, while most
''' linear-scan lookups fall back to a default. RunExpedition resolves one outing for one adventurer
''' and feeds RollEncounterOutcome, which uses a growth table to pick a stat to train. EquipItem,
''' StartCrafting and AdvanceCrafting move items in and out of stock through StockItem and
''' UnstockItem. The tables must be loaded before ResetGame or LoadState, because ResetGame reads
''' recipe 1 and LoadState restores into item and recipe records that already exist.
''' </summary>
Public Class GameState
    ''' <summary>
    ''' The five static tables are filled only by the Load* routines and are never cleared here, so
    ''' ResetGame and LoadState keep their records and change only their flags and state.
    ''' </summary>
    Dim recipes As Collection 'id,MovieRecord
    Dim areas As Collection 'id,ModeSettings
    Dim growthTables As Collection 'id,MetricRecord
    Dim items As Collection 'id,SessionRecord
    Dim monsters As Collection 'id,NamedRecord

    ''' <summary>
    ''' Each unit is stored under "ID" plus its Id, so AddAdventurer, LoadState and RemoveAdventurer
    ''' all depend on Id being set before the unit is added and left unchanged after.
    ''' </summary>
    Dim adventurers As Collection 'id,Unit
    ''' <summary>
    ''' Counts additions rather than current members. It starts at 1 and is only raised by
    ''' AddAdventurer, so RemoveAdventurer leaves it unchanged.
    ''' </summary>
    Dim recruitedCount As Integer
    Dim turn As Integer
    ''' <summary>
    ''' Each entry is a three-cell SortRecord: cell 0 is the queue id (also its key suffix), cell 1
    ''' the item Code, and cell 2 the remaining count that AdvanceCrafting decrements.
    ''' </summary>
    Dim craftingQueue As Collection 'ints作成履歴(),id,amount

    ''' <summary>
    ''' A missing id is caught and answered with a new blank Unit, so callers never get an
    ''' exception. That unit is not in the collection, so changes made to it are not kept.
    ''' </summary>
    Public Function GetAdventurer(ByVal adventurerId As Integer) As Unit
        Try
            GetAdventurer = adventurers("ID" & adventurerId)
        Catch ex As Exception
            GetAdventurer = New Unit
        End Try
    End Function
    ''' <summary>
    ''' Restores Hp to GetMaxHp for the first unit whose Id matches; an unknown id does nothing.
    ''' </summary>
    Public Sub ResetAdventurerStamina(ByVal adventurerId As Integer)
        For Each adventurer As Unit In adventurers
            With adventurer
                If .Id = adventurerId Then
                    .Hp = .GetMaxHp
                    Exit Sub
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Returns 0 when no unit has the id, 1 for a finished outing, 2 for a unit that ends low or
    ''' starts with no Hp, 3 for a monster encounter and 4 for a hazard. experience and message are
    ''' set only on some paths. areaId is not read.
    ''' </summary>
    Public Function RunExpedition(ByVal adventurerId As Integer, ByVal areaId As Integer, ByVal terrain As Integer, ByRef experience As Integer, ByRef message As String) As Integer
        Dim result As Integer = 0
        ' The ByRef outputs are cleared first, so a caller reusing variables never sees values
        ' from an earlier call.
        experience = 0
        message = ""
        Dim hasHazard As Boolean = False
        Dim hasEncounter As Boolean = False
        Dim hazardType As Integer = 0
        Dim isHardFight As Boolean = False


        For Each adventurer As Unit In adventurers

            With adventurer
                ' Only a unit with Hp above zero goes out. A matching unit with no Hp falls
                ' through to the check further down, which reports 2.
                If .Id = adventurerId AndAlso .Hp > 0 Then
                    Dim roll As Integer = Helpers.NextRandom(1, 100)
                    ' The roll plus the unit Id picks one of eight cases. For example, a roll of
                    ' 37 for Id 3 gives 40 Mod 8 = 0, the hazard case. Remainders 1, 6 and 7 start
                    ' nothing here but still lead to the ordinary fight below.
                    Select Case (roll + .Id) Mod 8

                        Case 0
                            ' Each terrain group maps to one hazard type. The special code that
                            ' cancels a type has the same id that GetStatName labels as protection
                            ' against it: code 1 against type 1, 4 against type 2, 3 against type
                            ' 3 and 2 against type 4. A terrain outside 1 to 8 gives no hazard.
                            Select Case terrain
                                Case 1, 2
                                    If .GetSpecialCode <> 1 Then
                                        hasHazard = True
                                        hazardType = 1
                                    End If

                                Case 3, 5, 8
                                    If .GetSpecialCode <> 4 Then
                                        hasHazard = True
                                        hazardType = 2
                                    End If
                                Case 4, 6
                                    If .GetSpecialCode <> 3 Then
                                        hasHazard = True
                                        hazardType = 3

                                    End If
                                Case 7
                                    If .GetSpecialCode <> 2 Then
                                        hasHazard = True

                                        hazardType = 4

                                    End If
                            End Select
                            ' A unit with Range 1 drops an already chosen hazard when the extra
                            ' roll is even, which halves its hazard chance.
                            If .Range = 1 Then
                                If Helpers.NextRandom(1, 100) Mod 2 = 0 Then
                                    hasHazard = False
                                    hazardType = 0
                                End If

                            End If
                        Case 4, 5
                            'イベント発生
                            If .GetSpecialCode = 10 Then
                                ' Mod binds tighter than subtraction, so this reads as (roll Mod
                                ' 10) minus twice the power. With power 2 the remainder must be 5
                                ' to 9 to meet a monster. With power 5 or more the result is never
                                ' above zero, so no encounter can happen here.
                                If Helpers.NextRandom(1, 100) Mod 10 - .GetSpecialPower * 2 > 0 Then
                                    hasEncounter = True
                                End If
                            Else

                                ' Without special code 10, Range 1 halves the encounter chance and
                                ' any other Range always meets a monster.
                                If .Range = 1 Then
                                    If Helpers.NextRandom(1, 100) Mod 2 = 0 Then
                                        hasEncounter = True
                                    End If
                                Else
                                    hasEncounter = True
                                End If

                            End If

                        ' A hard fight is certain except for Range 1, which gets it only when the
                        ' roll is a multiple of 4.
                        Case 2
                            If .Range = 1 Then
                                If Helpers.NextRandom(1, 100) Mod 4 = 0 Then
                                    isHardFight = True
                                End If
                            Else
                                isHardFight = True
                            End If

                        ' Only Range 3 can meet a monster on remainder 3. It first needs an even
                        ' roll, then passes the same special code 10 filter as above.
                        Case 3
                            If .Range = 3 Then
                                If Helpers.NextRandom(1, 100) Mod 2 = 0 Then
                                    'イベント発生
                                    If .GetSpecialCode = 10 Then
                                        If Helpers.NextRandom(1, 100) Mod 10 - .GetSpecialPower * 2 > 0 Then
                                            hasEncounter = True
                                        End If
                                    Else
                                        hasEncounter = True
                                    End If
                                End If
                            End If
                    End Select

                    ' hasHazard is set only on remainder 0, and hasEncounter only on 3, 4 or 5, so
                    ' at most one of them is true when this point is reached.
                    If hasHazard = True Then

                        Select Case hazardType
                            Case 1 '迷子
                                .TakeDamage(8 + Helpers.NextRandom(3, 8))
                                message = .Name & "は迷子になっています"
                            Case 2 '毒
                                .TakeDamage(10 + Helpers.NextRandom(4, 10))
                                message = .Name & "は毒に冒されています"
                            Case 3
                                .TakeDamage(12 + Helpers.NextRandom(5, 12))
                                message = .Name & "は寒さに凍えています"
                            Case 4
                                .TakeDamage(15 + Helpers.NextRandom(6, 15))
                                message = .Name & "は溺れています"
                        End Select

                        ' A hazard skips the fight, experience and training below. Its message and
                        ' damage are the whole outcome.
                        result = 4
                    Else
                        ' Without a hazard a fight always happens, even when nothing was rolled.
                        ' The hard fight feeds 2 to RollEncounterOutcome, the ordinary one feeds
                        ' 1.
                        If isHardFight = True Then
                            RollEncounterOutcome(.Id, 2)
                            .TakeDamage(5 + Helpers.NextRandom(2, 5))
                            ' Experience comes from total luck. With a luck of 10, a hard fight
                            ' draws between 10 and Fix(15) = 15.
                            experience = Helpers.NextRandom(.GetTotalLuck, Fix(.GetTotalLuck * 1.5))
                            If .Range = 1 Then
                                ' CInt rounds halves to the even number, so 15 / 2 = 7.5 becomes 8
                                ' while 13 / 2 = 6.5 becomes 6.
                                experience = CInt(experience / 2)

                            End If

                        Else
                            RollEncounterOutcome(.Id, 1)

                            .TakeDamage(8 + Helpers.NextRandom(4, 10))
                            experience = Helpers.NextRandom(.GetTotalLuck - 3, .GetTotalLuck + 3)
                            If .Range = 1 Then
                                experience = CInt(experience / 2)

                            End If
                        End If
                        ' Special code 8 adds a second call that charges the unit by its special
                        ' power on top of the fight's own charge.
                        If .GetSpecialCode = 8 Then
                            RollEncounterOutcome(.Id, .GetSpecialPower)

                        End If

                    End If
                    ' Hp is checked after this outing's damage. Tier 1 turns the result to 2 at 50
                    ' or less, Tier 2 at 30 or less and Tier 3 at 10 or less. Any other Tier keeps
                    ' 1.
                    If hasEncounter = False AndAlso hasHazard = False Then


                        result = 1
                        Select Case .Tier
                            Case 1
                                If .Hp <= 50 Then
                                    result = 2
                                End If
                            Case 2
                                If .Hp <= 30 Then
                                    result = 2
                                End If
                            Case 3
                                If .Hp <= 10 Then
                                    result = 2
                                End If

                        End Select

                    Else
                        ' Here the hazard case is already excluded, so this sets the encounter
                        ' message and result 3.
                        If hasEncounter = True Then
                            message = .Name & "はモンスターと遭遇"
                            result = 3

                        End If
                    End If
                    ' Special code 7 heals only after a plain result of 1, not after a low-Hp 2,
                    ' an encounter or a hazard.
                    If result = 1 And .GetSpecialCode = 7 Then
                        .Heal(.GetSpecialPower * Helpers.NextRandom(2, 4))

                    End If
                    ' Ids are unique keys, so the loop stops at the first match either way.
                    Exit For
                End If
                ' Reached only when the id matched but Hp was zero or less, since a live match has
                ' already left the loop.
                If .Id = adventurerId Then
                    result = 2
                    Exit For

                End If
            End With

        Next

        Return result
    End Function

    ''' <summary>
    ''' Picks uniformly among items whose Slot10 status is above zero and whose Level is not 14, and
    ''' returns that item's Code, or 0 when no item qualifies.
    ''' </summary>
    Public Function PickRandomItemId() As Integer

        Dim result As Integer = 0
        Dim candidates As New Collection

        Dim record As Helpers.SortRecord

        For Each item As SessionRecord In items

            With item
                If .GetStatusValue(SessionRecord.SessionStatus.Slot10) > 0 AndAlso .Level <> 14 Then
                    ' SortRecord takes its highest cell index, so 0 makes a one-cell holder for
                    ' the Code.
                    record = New Helpers.SortRecord(0)
                    record.SetCell(0, .Code)
                    candidates.Add(record)

                End If
            End With
        Next
        If candidates.Count > 0 Then
            ' The pick is a 1-based position. The loop counts entries from 1 and stops when the
            ' count reaches it.
            Dim pick As Integer = Helpers.NextRandom(1, candidates.Count)
            Dim index As Integer = 1
            For Each entry As Helpers.SortRecord In candidates
                If index = pick Then
                    result = entry.GetCell(0)
                    Exit For

                End If
                index += 1
            Next

        End If

        Return result

    End Function

    Public Function GetTurn() As Integer
        Return turn
    End Function
    ''' <summary>
    ''' Starting at -1 lets a unit with a slot total of 0 win. The strict comparison keeps the first
    ''' unit on ties. With no adventurers, the name is left as passed in and the power stays -1.
    ''' </summary>
    Public Sub FindStrongestAdventurer(ByRef strongestName As String, ByRef strongestPower As Integer)


        strongestPower = -1
        For Each adventurer As Unit In adventurers

            With adventurer
                If .GetTotalSlotValues > strongestPower Then
                    strongestPower = .GetTotalSlotValues
                    strongestName = .Name
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Each call counts every queued entry down by one. An entry that reaches "0" is moved into
    ''' stock and removed from the queue, and one colored completion line per finished item is
    ''' returned. Nothing finishing gives an empty string.
    ''' </summary>
    Public Function AdvanceCrafting() As String

        Dim result As String = ""

        For Each entry As Helpers.SortRecord In craftingQueue

            With entry
                .SetCell(2, CInt(.GetCell(2)) - 1)
                ' Cells read back as strings, so the count is compared with the text "0". A count
                ' entered as 1 finishes on the first call after StartCrafting.
                If .GetCell(2) = "0" Then
                    StockItem(.GetCell(1))
                    result = Helpers.AppendLine(result, "<color=#ffa500>" & GetItemName(.GetCell(1)) & "</color>が完成しました")
                    craftingQueue.Remove("ID" & .GetCell(0))

                End If
            End With
        Next

        Return result
    End Function
    ''' <summary>
    ''' Enables only the first recipe whose Priority equals the level and returns its unlock
    ''' message. No match returns an empty string and changes nothing.
    ''' </summary>
    Public Function UnlockRecipe(ByVal recipeLevel As Integer) As String
        Dim ret As String = ""
        For Each recipe As MovieRecord In recipes
            With recipe
                If .Priority = recipeLevel Then
                    .IsEnabled = True
                    ret = .Name & "が編成できるようになりました"
                    Exit For

                End If
            End With
        Next
        Return ret
    End Function
    ''' <summary>
    ''' Opens every item whose Version equals the recipe id, and reports how many were opened, or an
    ''' empty string when none were.
    ''' </summary>
    Public Function UnlockItemsForRecipe(ByVal recipeId As Integer) As String
        Dim ret As String = ""
        Dim unlocked As Integer = 0
        For Each item As SessionRecord In items
            With item
                If .Version = recipeId Then
                    .IsOpen = True
                    unlocked += 1

                End If
            End With

        Next
        If unlocked > 0 Then
            ret = unlocked & "種類のアイテムが作成可能になりました"


        End If
        Return ret
    End Function
    ''' <summary>
    ''' Expects six parts split by "/": item states, crafting queue, serialized units, enabled
    ''' recipe ids, recruited count and turn. Entries inside a part are split by ":" and fields by
    ''' ";", so Serialize output that contained either separator would shift the split.
    ''' </summary>
    Public Sub LoadState(ByVal data As String)

        Dim parts As String()
        parts = data.Split("/")

        ' Any other number of parts leaves the whole state untouched.
        If UBound(parts) = 5 Then

            'アイテム作成種類
            For Each item As SessionRecord In items
                ' Every item is closed first, so items missing from the save end up closed rather
                ' than keeping their state from the current game.
                item.Close()
            Next
            Dim entries As String() = parts(0).Split(":")

            For i As Integer = 0 To UBound(entries)
                Dim fields As String() = entries(i).Split(";")
                For Each item As SessionRecord In items
                    With item
                        ' Each entry's first field is matched against item Codes; an entry with no
                        ' matching item is skipped.
                        If .Code = CInt(fields(0)) Then
                            .Restore(fields(1), fields(2))
                            Exit For
                        End If
                    End With
                Next

            Next

            'アイテム作成
            For Each entry As Helpers.SortRecord In craftingQueue
                ' The queue is emptied before loading, so the saved queue replaces the current one
                ' instead of adding to it.
                craftingQueue.Remove("ID" & entry.GetCell(0))
            Next

            If parts(1) <> "" Then
                entries = parts(1).Split(":")

                For i As Integer = 0 To UBound(entries)
                    Dim fields As String() = entries(i).Split(";")

                    Dim record As New Helpers.SortRecord(2)
                    record.SetCell(0, fields(0))
                    record.SetCell(1, fields(1))
                    record.SetCell(2, fields(2))
                    ' Queue keys come from the saved ids, so two entries with the same id would
                    ' make Add throw.
                    craftingQueue.Add(record, "ID" & record.GetCell(0))


                Next

            End If

            For Each adventurer As Unit In adventurers
                ' All current units are removed before the saved ones are deserialized and added
                ' under "ID" plus their restored Id.
                adventurers.Remove("ID" & adventurer.Id)
            Next

            If parts(2) <> "" Then
                entries = parts(2).Split(":")
                For i As Integer = 0 To UBound(entries)
                    Dim adventurer As New Unit
                    adventurer.Deserialize(entries(i))
                    adventurers.Add(adventurer, "ID" & adventurer.Id)
                Next

            End If

            'unit
            For Each recipe As MovieRecord In recipes
                ' Recipes go back to their reset state, and only the ids listed in part 3 are
                ' enabled again. Unknown ids are skipped.
                recipe.Reset()
            Next
            If parts(3) <> "" Then
                entries = parts(3).Split(":")
                For i As Integer = 0 To UBound(entries)


                    For Each recipe As MovieRecord In recipes
                        If recipe.Id = CInt(entries(i)) Then
                            recipe.IsEnabled = True
                            Exit For
                        End If
                    Next
                Next
            End If

            ' Both counters are parsed last, after the collections, and are the only plain numbers
            ' in the save.
            recruitedCount = CInt(parts(4))
            turn = CInt(parts(5))
        End If

    End Sub

    ''' <summary>
    ''' Writes the same six parts that LoadState reads. Items and units are always written whole,
    ''' the crafting queue as its three cells joined by ";", and recipes only when enabled.
    ''' </summary>
    Public Function SaveState() As String

        Dim parts(5) As String
        For Each item As SessionRecord In items

            With item
                parts(0) &= .Serialize & ":"

            End With
        Next
        ' Each entry is followed by ":", and the trailing one is trimmed so LoadState does not
        ' split out an empty last entry.
        parts(0) = Helpers.TrimLastChar(parts(0))

        For Each entry As Helpers.SortRecord In craftingQueue

            With entry
                parts(1) &= .JoinCells(";") & ":"

            End With
        Next
        parts(1) = Helpers.TrimLastChar(parts(1))

        For Each adventurer As Unit In adventurers

            With adventurer
                parts(2) &= .Serialize & ":"

            End With
        Next
        parts(2) = Helpers.TrimLastChar(parts(2))

        For Each recipe As MovieRecord In recipes


            With recipe
                If .IsEnabled = True Then
                    parts(3) &= .Id & ":"
                End If
            End With
        Next
        parts(3) = Helpers.TrimLastChar(parts(3))
        parts(4) = recruitedCount
        parts(5) = turn

        ' The six parts are joined with "/". An empty part still keeps its place, so LoadState
        ' always gets exactly six.
        Dim ret As String = Join(parts, "/")
        Return ret
    End Function


    ''' <summary>
    ''' Calls Advance on the first item with this Code. Used when crafting finishes and when an item
    ''' comes off an adventurer; an unknown Code does nothing.
    ''' </summary>
    Public Sub StockItem(ByVal itemId As Integer)
        For Each item As SessionRecord In items
            With item
                If .Code = itemId Then
                    .Advance()
                    Return

                End If
            End With

        Next

    End Sub

    ''' <summary>
    ''' The counterpart of StockItem, called when an item is put into an adventurer's slot.
    ''' </summary>
    Public Sub UnstockItem(ByVal itemId As Integer)
        For Each item As SessionRecord In items
            With item
                If .Code = itemId Then
                    .Retreat()
                    Return

                End If
            End With

        Next

    End Sub

    ''' <summary>
    ''' Queues one item with a fresh id from NextFreeCraftingId and a count of 1, so the next
    ''' AdvanceCrafting call finishes it.
    ''' </summary>
    Public Sub StartCrafting(ByVal itemId As Integer)
        Dim record As New Helpers.SortRecord(2)
        With record
            .SetCell(0, NextFreeCraftingId)
            .SetCell(1, itemId)
            .SetCell(2, CInt(1))
        End With
        craftingQueue.Add(record, "ID" & record.GetCell(0))
    End Sub
    ''' <summary>
    ''' Lists each queued item with its remaining count, under a heading line, or returns a fixed
    ''' placeholder line when the queue is empty.
    ''' </summary>
    Public Function DescribeCrafting() As String
        Dim result As String = ""
        For Each entry As Helpers.SortRecord In craftingQueue
            With entry

                Dim line As String = GetItemName(.GetCell(1))

                line = "・" & line & " (" & .GetCell(2) & "ヶ月)"

                result = Helpers.AppendLine(result, line)


            End With

        Next
        If result = "" Then
            result = "製作アイテムなし"
        Else
            result = "製作中のアイテム" & vbCrLf & result
        End If
        Return result
    End Function
    Public Function GetCraftingCount() As Integer
        Return craftingQueue.Count
    End Function
    ''' <summary>
    ''' Returns the smallest id from 0 upward that no queued entry uses. For queue ids 0, 1 and 3 it
    ''' returns 2. If 0 to 10000 were all taken the result would stay 0.
    ''' </summary>
    Public Function NextFreeCraftingId() As Integer

        Dim found As Boolean = False
        Dim result As Integer = 0
        Dim candidate As Integer
        For candidate = 0 To 10000
            found = False
            For Each entry As Helpers.SortRecord In craftingQueue
                If CInt(entry.GetCell(0)) = candidate Then

                    found = True
                    Exit For

                End If

            Next

            If found = False Then


                result = candidate
                Exit For
            End If
        Next


        Return result
    End Function

    ''' <summary>
    ''' A direct keyed lookup, so an id with no item makes the Collection indexer throw rather than
    ''' return a default.
    ''' </summary>
    Public Function GetItemName(ByVal itemId As Integer) As String
        Dim item As SessionRecord = items("ID" & itemId)

        Return item.Token

    End Function
    ''' <summary>
    ''' Unlike GetItemName, this scans the items and returns 0 for an unknown id.
    ''' </summary>
    Public Function GetItemStat(ByVal itemId As Integer, ByVal stat As SessionRecord.SessionStatus) As Integer
        Dim result As Integer = 0
        For Each item As SessionRecord In items

            With item
                If .Code = itemId Then
                    result = .GetStatusValue(stat)
                    Exit For
                End If
            End With

        Next

        Return result

    End Function
    ''' <summary>
    ''' Ids 1 to 11 get fixed labels, ids 12 to 17 get a stat label with "+1" appended, and any
    ''' other id gets an empty string. RunExpedition tests codes 1 to 4, 7, 8 and 10 against these
    ''' same ids.
    ''' </summary>
    Public Function GetStatName(ByVal statId As Integer) As String


        Dim bonus As String = "+1"
        Dim result As String = ""
        Select Case statId
            Case 1
                result = "迷子防止"
            Case 2
                result = "溺れ防止"
            Case 3
                result = "寒さ耐性"
            Case 4
                result = "毒防止"
            Case 5
                result = "探索アップ"
            Case 6
                result = "おしゃれアップ"
            Case 7
                result = "耐久回復"
            Case 8
                result = "経験値アップ"
            Case 9
                result = "退却成功アップ"
            Case 10
                result = "モンスター遭遇ダウン"
            Case 11
                result = "敗北時、生還率アップ"
            Case 12
                result = "攻撃力" & bonus

            Case 13
                result = "防御力" & bonus

            Case 14
                result = "命中" & bonus

            Case 15
                result = "回避" & bonus

            Case 16
                result = "速度" & bonus

            Case 17
                result = "探索" & bonus


        End Select


        Return result

    End Function
    ''' <summary>
    ''' Maps an item kind to a category label. Kinds 1 to 6 share one label, 7 and 8 share another,
    ''' and values outside 1 to 13 give an empty string.
    ''' </summary>
    Public Function GetCategoryName(ByVal kind As Integer) As String

        Dim result As String = ""

        Select Case kind
            Case 1, 2, 3, 4, 5, 6
                result = "攻撃"
            Case 7, 8
                result = "防御"
            Case 9
                result = "命中"
            Case 10
                result = "速度"
            Case 11
                result = "回避"
            Case 12
                result = "耐久"
            Case 13
                result = "装飾品"

        End Select
        Return result
    End Function
    ''' <summary>
    ''' One label per kind from 1 to 13; other values give an empty string.
    ''' </summary>
    Public Function GetEquipmentKind(ByVal kind As Integer) As String

        Dim result As String = ""

        Select Case kind
            Case 1
                result = "剣"
            Case 2
                result = "大剣"
            Case 3
                result = "槍"
            Case 4
                result = "大槍"
            Case 5
                result = "弓"
            Case 6
                result = "重弓"
            Case 7
                result = "軽鎧"
            Case 8
                result = "重鎧"
            Case 9
                result = "腕"
            Case 10
                result = "靴"
            Case 11
                result = "盾"
            Case 12
                result = "兜"
            Case 13
                result = "装飾品"

        End Select
        Return result
    End Function

    ''' <summary>
    ''' Builds display rows for stocked items of one Level. A row is only made when the Slot10
    ''' status is above zero.
    ''' </summary>
    Public Function ListItemsByCategory(ByVal category As Integer) As ArrayList
        Dim result As New ArrayList
        Dim record As Helpers.SortRecord
        For Each item As SessionRecord In items
            With item
                If .Level = category AndAlso .GetStatusValue(SessionRecord.SessionStatus.Slot10) > 0 Then
                    ' Five cells, 0 to 4: a zero in cell 0, then name, detail text, stock value
                    ' and Code in cell 4, which lets the caller map a chosen row back to an item.
                    record = New Helpers.SortRecord(4)
                    record.SetCell(0, 0)
                    record.SetCell(1, .Token)
                    ' Categories 13 and 14 show the label of the item's Limit code. Every other
                    ' category shows its Timeout value.
                    If category = 13 OrElse category = 14 Then
                        record.SetCell(2, GetStatName(.Limit))
                    Else
                        record.SetCell(2, .Timeout)
                    End If
                    record.SetCell(3, .GetStatusValue(SessionRecord.SessionStatus.Slot10))
                    record.SetCell(4, .Code)
                    result.Add(record)
                End If
            End With
        Next
        Return result

    End Function
    ''' <summary>
    ''' Lists every open item as an eight-cell row. Cell 4 gets the key "ff0000" when count is below
    ''' the item's Retries.
    ''' </summary>
    Public Function ListEquippedItems(ByVal count As Integer) As ArrayList
        Dim list As New ArrayList
        Dim record As Helpers.SortRecord
        For Each item As SessionRecord In items
            With item
                If .IsOpen = True Then
                    record = New Helpers.SortRecord(7)
                    With record
                        .SetCell(0, 0)
                        .SetCell(1, item.Token)
                        .SetCell(2, GetEquipmentKind(item.Level))
                        Select Case item.Level
                            ' Only Levels 1 to 12 show Timeout. Any other Level shows 0 in that
                            ' cell.
                            Case 1 To 12
                                .SetCell(3, item.Timeout)
                            Case Else
                                .SetCell(3, 0)
                        End Select

                        .SetCell(4, item.Retries)
                        If count < item.Retries Then
                            .SetKey(4, "ff0000")
                        End If
                        .SetCell(5, item.Delay)
                        .SetCell(6, item.GetStatusValue(SessionRecord.SessionStatus.Slot10))
                        .SetCell(7, item.Code)
                    End With
                    list.Add(record)
                End If
            End With
        Next
        Return list
    End Function
    Public Function GetRecruitedCount() As Integer
        Return recruitedCount
    End Function
    Public Function GetAdventurerCount() As Integer
        Return adventurers.Count
    End Function

    ''' <summary>
    ''' Puts an item into a unit's slot and takes it out of stock, or clears the slot when itemId is
    ''' 0 or less. The item that was there before goes back into stock.
    ''' </summary>
    Public Sub EquipItem(ByVal adventurerId As Integer, ByVal slot As Integer, ByVal itemId As Integer)
        Dim previousItemId As Integer = 0
        For Each adventurer As Unit In adventurers

            With adventurer
                If .Id = adventurerId Then
                    ' The old slot value must be read before SetSlot or ClearSlot overwrites it,
                    ' or the old item could not be restocked.
                    previousItemId = .GetSlotValue(slot)

                    If itemId > 0 Then

                        ' A keyed lookup. An unknown item id throws before the slot or stock
                        ' changes. Re-equipping the same item unstocks and then restocks it,
                        ' leaving stock as it was.
                        Dim item As SessionRecord = items("ID" & itemId)
                        .SetSlot(slot, item.Code, item.Timeout, item.Limit, item.MaxItems)
                        UnstockItem(itemId)
                    Else
                        .ClearSlot(slot)
                    End If

                    If previousItemId > 0 Then
                        StockItem(previousItemId)


                    End If
                    Exit Sub
                End If
            End With

        Next

    End Sub

    ''' <summary>
    ''' Returns the equipped item's name, plus its Slot4 stat in brackets when withStat is set. An
    ''' unknown unit gives an empty string.
    ''' </summary>
    Public Function DescribeEquipment(ByVal adventurerId As Integer, ByVal slot As Integer, Optional ByVal withStat As Boolean = False) As String
        Dim result As String = ""

        For Each adventurer As Unit In adventurers

            With adventurer
                If .Id = adventurerId Then
                    If .GetSlotValue(slot) <> 0 Then
                        result = GetItemName(.GetSlotValue(slot))
                        If withStat = True Then
                            result = result & "(" & GetItemStat(.GetSlotValue(slot), SessionRecord.SessionStatus.Slot4) & ")"
                        End If
                    ElseIf slot <> 6 Then
                        result = "支給品"
                    Else
                        result = "なし"
                    End If

                    Exit For
                End If


            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Unlike DescribeEquipment, this returns the same fixed label for an empty slot and for an
    ''' unknown unit.
    ''' </summary>
    Public Function GetEquippedItemName(ByVal adventurerId As Integer, ByVal slot As Integer) As String

        Dim result As String = "なし"
        For Each adventurer As Unit In adventurers

            With adventurer
                If .Id = adventurerId Then
                    Dim itemId As Integer = .GetSlotValue(slot)
                    If itemId > 0 Then
                        result = GetItemName(itemId)
                    End If

                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Lists units that do not appear in assigned, whose SortRecords hold a unit id in cell 0. Each
    ''' row has nine cells: a leading 0, the name, six stat totals, and the Id in cell 8.
    ''' </summary>
    Public Function ListIdleAdventurers(ByRef assigned As Collection) As ArrayList
        Dim result As New ArrayList
        Dim found As Boolean = False


        Dim record As Helpers.SortRecord
        For Each adventurer As Unit In adventurers

            With adventurer
                found = False
                For Each entry As Helpers.SortRecord In assigned


                    If CInt(entry.GetCell(0)) = adventurer.Id Then
                        found = True
                        Exit For

                    End If
                Next

                If found = False Then
                    record = New Helpers.SortRecord(8)
                    record.SetCell(0, 0)
                    record.SetCell(1, .Name)
                    record.SetCell(2, .GetTotalAttack)
                    record.SetCell(3, .GetTotalDefense)
                    record.SetCell(4, .GetTotalSpeed)
                    record.SetCell(5, .GetTotalAccuracy)
                    record.SetCell(6, .GetTotalEvasion)
                    record.SetCell(7, .GetTotalLuck)
                    record.SetCell(8, .Id)
                    result.Add(record)
                End If
            End With
        Next
        Return result
    End Function
    Public Function GetAdventurerName(ByVal adventurerId As Integer) As String

        Dim result As String = ""
        For Each adventurer As Unit In adventurers

            With adventurer
                If .Id = adventurerId Then
                    result = .Name
                    Exit For

                End If
            End With

        Next
        Return result

    End Function

    Public Sub SetAdventurerName(ByVal adventurerId As Integer, ByVal newName As String)
        For Each adventurer As Unit In adventurers

            With adventurer
                If .Id = adventurerId Then
                    .Name = newName
                    Exit Sub

                End If
            End With

        Next
    End Sub
    Public Function GetAdventurerDropTableId(ByVal adventurerId As Integer) As Integer

        ' Stays 0 when no unit has the id.
        Dim result As Integer = 0
        For Each adventurer As Unit In adventurers

            With adventurer
                If .Id = adventurerId Then
                    ' This returns the unit's Level, which is the recipe id or monster Kind it
                    ' was made from.
                    result = .Level
                    Exit For
                End If
            End With

        Next
        Return result
    End Function
    ''' <summary>
    ''' Returns the unit's GetHpBarLength value, or 0 when the id is unknown.
    ''' </summary>
    Public Function GetAdventurerRank(ByVal adventurerId As Integer) As Integer

        Dim result As Integer = 0
        For Each adventurer As Unit In adventurers

            With adventurer
                If .Id = adventurerId Then
                    result = .GetHpBarLength
                    Exit For
                End If
            End With

        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds nine-cell rows, from 0 to 9, for enabled recipes. Duration in cell 8 is given the key
    ''' "FF0000" when level is below it, and the recipe Id goes in cell 9.
    ''' </summary>
    Public Function ListUnlockedRecipes(ByVal level As Integer) As ArrayList
        Dim result As New ArrayList
        Dim record As Helpers.SortRecord
        For Each recipe As MovieRecord In recipes
            With recipe
                If .IsEnabled = True Then
                    record = New Helpers.SortRecord(9)
                    With record
                        .SetCell(0, 0)
                        .SetCell(1, recipe.Name)
                        .SetCell(2, recipe.Width)
                        .SetCell(3, recipe.Height)
                        .SetCell(4, recipe.Depth)
                        .SetCell(5, recipe.OffsetX)
                        .SetCell(6, recipe.OffsetY)
                        .SetCell(7, recipe.Score)
                        .SetCell(8, recipe.Duration)
                        If level < recipe.Duration Then
                            .SetKey(8, "FF0000")
                        End If
                        .SetCell(9, recipe.Id)

                    End With
                    result.Add(record)
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Collection.Add throws on a duplicate key, so a unit whose Id is already present is rejected
    ''' before the counter goes up.
    ''' </summary>
    Public Sub AddAdventurer(ByVal adventurer As Unit)
        adventurers.Add(adventurer, "ID" & adventurer.Id)
        recruitedCount += 1
    End Sub

    ''' <summary>
    ''' A missing id is swallowed. recruitedCount is not lowered.
    ''' </summary>
    Public Sub RemoveAdventurer(ByVal adventurerId As Integer)

        Try
            adventurers.Remove("ID" & adventurerId)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 for an unknown recipe id instead of throwing.
    ''' </summary>
    Public Function GetRecipeStat(ByVal recipeId As Integer, ByVal attribute As MovieRecord.MovieAttribute) As Integer
        Dim result As Integer = 0
        For Each recipe As MovieRecord In recipes

            With recipe
                If .Id = recipeId Then
                    result = .GetAttribute(attribute)
                    Exit For
                End If
            End With

        Next

        Return result

    End Function

    Public Function GetRecipeName(ByVal recipeId As Integer) As String
        Dim result As String = ""
        For Each recipe As MovieRecord In recipes

            With recipe
                If .Id = recipeId Then
                    result = .Name

                    Exit For

                End If
            End With

        Next
        Return result
    End Function
    ''' <summary>
    ''' A keyed lookup that throws on an unknown id, unlike GetRecipeName and GetRecipeStat.
    ''' </summary>
    Public Function GetRecipe(ByVal recipeId As Integer) As MovieRecord
        Dim recipe As MovieRecord = recipes("ID" & recipeId)
        Return recipe
    End Function
    ''' <summary>
    ''' An unknown area id falls back to the area stored as "ID1". If that key is missing as well,
    ''' the fallback throws.
    ''' </summary>
    Public Function GetArea(ByVal areaId As Integer) As ModeSettings
        Try
            GetArea = areas("ID" & areaId)

        Catch ex As Exception
            GetArea = areas("ID1")
        End Try
    End Function
    ''' <summary>
    ''' Charges the unit by amount, and only when AddCharge reports true does it train one stat
    ''' chosen from the unit's growth table.
    ''' </summary>
    Public Sub RollEncounterOutcome(ByVal adventurerId As Integer, ByVal amount As Integer)

        For Each adventurer As Unit In adventurers
            With adventurer
                If .Id = adventurerId Then

                    If .AddCharge(amount) Then
                        ' Growth tables are keyed by the unit's Level, which holds the recipe id
                        ' or monster Kind the unit was made from. A unit whose Level has no table
                        ' makes this lookup throw.
                        Dim growth As MetricRecord = growthTables("ID" & .Level)
                        ' The five growth values act as stacked percentage bands. With Beta 30 and
                        ' Gamma 20, a roll of 45 misses Beta and is reduced to 15, which falls
                        ' inside Gamma and trains stat 2.
                        Dim roll As Integer = Helpers.NextRandom(1, 100)
                        Dim trained As Boolean = False
                        If growth.Beta >= roll Then
                            .TrainStat(1)
                            trained = True
                        Else
                            roll -= growth.Beta
                        End If

                        If trained = False AndAlso growth.Gamma >= roll Then

                            .TrainStat(2)
                            trained = True
                        Else
                            roll -= growth.Gamma

                        End If

                        If trained = False AndAlso growth.Delta >= roll Then
                            .TrainStat(3)
                            trained = True
                        Else
                            roll -= growth.Delta

                        End If
                        If trained = False AndAlso growth.Epsilon >= roll Then
                            .TrainStat(4)
                            trained = True

                        Else
                            roll -= growth.Epsilon
                        End If
                        If trained = False AndAlso growth.Zeta >= roll Then
                            .TrainStat(5)

                            trained = True

                        End If

                        If trained = True Then
                            Exit Sub

                        End If

                        ' A roll above the sum of all five bands trains stat 6. If the bands add
                        ' up to 100 or more, this line is reached only for rolls that overshoot
                        ' that sum.
                        .TrainStat(6)

                    End If


                    Exit Sub

                End If

            End With
        Next

    End Sub
    ''' <summary>
    ''' Builds an unregistered unit from a recipe. The six stats come from the recipe's fields, Hp
    ''' starts at 100, and Range, Rank and Tier are 2, so RunExpedition uses the 30 Hp threshold for
    ''' it. Id stays unset, so the caller must assign it before AddAdventurer. An unknown recipe id
    ''' throws.
    ''' </summary>
    Public Function CreateAdventurerFromRecipe(ByVal recipeId As Integer) As Unit
        Dim adventurer As New Unit
        Dim recipe As MovieRecord = recipes("ID" & recipeId)
        With adventurer
            .Hp = 100
            .Attack = recipe.Width
            .Defense = recipe.Height
            .Speed = recipe.Depth
            .Accuracy = recipe.OffsetX
            .Evasion = recipe.OffsetY
            .Luck = recipe.Score
            .Resist = 0
            .Level = recipeId
            .Range = 2
            .Rank = 2
            .Tier = 2
        End With
        Return adventurer
    End Function

    ''' <summary>
    ''' Matches monsters by Score, not by the Kind they are keyed under. With no match the blank
    ''' Unit comes back. Since the loop does not stop, the last matching record wins.
    ''' </summary>
    Public Function CreateMonster(ByVal monsterId As Integer) As Unit
        Dim adventurer As New Unit
        For Each monster As NamedRecord In monsters
            With monster
                If .Score = monsterId Then
                    adventurer.Attack = .Weight
                    adventurer.Defense = .Height
                    adventurer.Speed = .Cost
                    adventurer.Accuracy = .Rank
                    adventurer.Evasion = .Level
                    adventurer.Level = .Kind
                    adventurer.Name = .Label
                    ' Hp is 30 plus three times the draw, so a draw of 5 gives 45. Rank is also
                    ' drawn at random per monster.
                    adventurer.Hp = 30 + Helpers.NextRandom(1, 20) * 3
                    adventurer.Rank = Helpers.NextRandom(1, 3)
                End If
            End With
        Next
        Return adventurer
    End Function

    ''' <summary>
    ''' Returns 0 when no unit has the id.
    ''' </summary>
    Public Function GetAdventurerConditionValue(ByVal adventurerId As Integer, ByVal stat As Unit.UnitStat) As Integer
        Dim result As Integer = 0
        For Each adventurer As Unit In adventurers

            With adventurer
                If .Id = adventurerId Then
                    result = .GetStat(stat)

                End If
            End With


        Next
        Return result
    End Function
    ''' <summary>
    ''' Passes the stat enum straight to TrainStat, the same routine RollEncounterOutcome calls with
    ''' plain numbers.
    ''' </summary>
    Public Sub ApplyAdventurerCondition(ByVal adventurerId As Integer, ByVal stat As Unit.UnitStat)
        For Each adventurer As Unit In adventurers

            With adventurer
                If .Id = adventurerId Then
                    .TrainStat(stat)

                End If
            End With

        Next

    End Sub
    Public Function GetAdventurerType(ByVal adventurerId As Integer) As Integer
        ' This and the two getters that follow return 1 when no unit matches, not 0.
        Dim result As Integer = 1

        For Each adventurer As Unit In adventurers

            With adventurer
                If .Id = adventurerId Then
                    result = .Range
                    Exit For
                End If
            End With

        Next
        Return result

    End Function
    Public Function GetAdventurerSkill(ByVal adventurerId As Integer) As Integer

        Dim result As Integer = 1


        For Each adventurer As Unit In adventurers

            With adventurer
                If .Id = adventurerId Then
                    result = .Rank
                    Exit For
                End If
            End With

        Next
        Return result

    End Function

    Public Function GetAdventurerTier(ByVal adventurerId As Integer) As Integer
        Dim result As Integer = 1

        For Each adventurer As Unit In adventurers

            With adventurer
                If .Id = adventurerId Then
                    result = .Tier
                    Exit For
                End If
            End With

        Next
        Return result


    End Function

    ''' <summary>
    ''' This and the two setters that follow change only the first matching unit. An unknown id does
    ''' nothing.
    ''' </summary>
    Public Sub SetAdventurerType(ByVal adventurerId As Integer, ByVal value As Integer)
        For Each adventurer As Unit In adventurers

            With adventurer
                If .Id = adventurerId Then


                    .Range = value
                    Exit Sub

                End If
            End With

        Next

    End Sub

    Public Sub SetAdventurerSkill(ByVal adventurerId As Integer, ByVal value As Integer)
        For Each adventurer As Unit In adventurers

            With adventurer
                If .Id = adventurerId Then


                    .Rank = value
                    Exit Sub

                End If
            End With

        Next

    End Sub
    Public Sub SetAdventurerTier(ByVal adventurerId As Integer, ByVal value As Integer)
        For Each adventurer As Unit In adventurers

            With adventurer
                If .Id = adventurerId Then


                    .Tier = value
                    Exit Sub

                End If
            End With

        Next

    End Sub
    ''' <summary>
    ''' Returns the smallest id from 1 upward that no unit uses, so a freed id is reused. For units
    ''' 1, 2 and 4 it returns 3. If 1 to 1000 were all taken, the result stays 1.
    ''' </summary>
    Public Function NextFreeAdventurerId() As Integer
        Dim found As Boolean = False


        Dim result As Integer = 1
        Dim candidate As Integer

        For candidate = 1 To 1000
            found = False
            For Each adventurer As Unit In adventurers
                If adventurer.Id = candidate Then
                    found = True
                    Exit For

                End If


            Next

            If found = False Then

                result = candidate
                Exit For

            End If
        Next

        Return result

    End Function
    ''' <summary>
    ''' Starts a new game: recipes are reset and only recipe 1 is enabled, the counters restart,
    ''' items are closed, the queue and all units are cleared, and one starter unit is built from
    ''' recipe 1.
    ''' </summary>
    Public Sub ResetGame()

        Dim firstRecipe As MovieRecord
        Dim adventurer As Unit

        For Each recipe As MovieRecord In recipes

            recipe.Reset()

        Next


        ' This and CreateAdventurerFromRecipe throw if recipe 1 was not loaded, so recipes must be
        ' loaded before any reset.
        firstRecipe = recipes("ID" & 1)
        firstRecipe.IsEnabled = True
        recruitedCount = 1
        turn = 0


        For Each item As SessionRecord In items
            item.Close()
        Next

        For Each entry As Helpers.SortRecord In craftingQueue
            craftingQueue.Remove("ID" & entry.GetCell(0))
        Next


        For Each member As Unit In adventurers
            adventurers.Remove("ID" & member.Id)
        Next
        adventurer = CreateAdventurerFromRecipe(1)

        With adventurer
            .Name = "ロンデール兵1"
            ' The units were cleared above, so this is always 1 here.
            .Id = NextFreeAdventurerId()
        End With
        ' AddAdventurer raises the counter set to 1 above, so after a reset recruitedCount is 2.
        AddAdventurer(adventurer)

    End Sub
    ''' <summary>
    ''' Sections 5 to 9 go to the matching loader; any other number is ignored. Loaders add to their
    ''' tables without clearing them, so loading a section twice throws on the first repeated key.
    ''' </summary>
    Public Sub LoadDataSection(ByVal section As Integer, ByRef data As String)

        Select Case section
            Case 5
                LoadRecipes(data)
            Case 6
                LoadAreas(data)
            Case 7
                LoadGrowthTables(data)
            Case 8
                LoadItems(data)
            Case 9
                LoadMonsters(data)
        End Select

    End Sub
    Private Sub LoadMonsters(ByVal data As String)
        ' CRLF is turned into CR before splitting, so both line-ending styles give one record per
        ' line, and blank lines are skipped. The 1-based loop reads lines(i - 1).
        Dim lines As String() = data.Replace(vbCrLf, vbCr).Split(CChar(vbCr))
        For i As Integer = 1 To lines.Count
            If lines(i - 1) <> "" Then
                Dim monster As New NamedRecord
                monster.Parse(lines(i - 1))
                ' Monsters are keyed by Kind, items by Code, growth tables by Alpha, areas by
                ' Width and recipes by Id. The lookups elsewhere use those same keys.
                monsters.Add(monster, "ID" & monster.Kind)
                monster = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' Items are keyed by Code, the key that GetItemName, EquipItem and LoadState depend on.
    ''' </summary>
    Private Sub LoadItems(ByVal data As String)
        Dim lines As String() = data.Replace(vbCrLf, vbCr).Split(CChar(vbCr))
        For i As Integer = 1 To lines.Count
            If lines(i - 1) <> "" Then
                Dim item As New SessionRecord
                item.Parse(lines(i - 1))
                items.Add(item, "ID" & item.Code)
                item = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' Growth tables are keyed by Alpha, which RollEncounterOutcome matches against a unit's Level.
    ''' </summary>
    Private Sub LoadGrowthTables(ByVal data As String)
        Dim lines As String() = data.Replace(vbCrLf, vbCr).Split(CChar(vbCr))
        For i As Integer = 1 To lines.Count
            If lines(i - 1) <> "" Then
                Dim growth As New MetricRecord
                growth.Parse(lines(i - 1))
                growthTables.Add(growth, "ID" & growth.Alpha)
                growth = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' Areas are keyed by Width, so GetArea and its "ID1" fallback look up this field.
    ''' </summary>
    Private Sub LoadAreas(ByVal data As String)
        Dim lines As String() = data.Replace(vbCrLf, vbCr).Split(CChar(vbCr))
        For i As Integer = 1 To lines.Count
            If lines(i - 1) <> "" Then
                Dim area As New ModeSettings
                area.Parse(lines(i - 1))
                areas.Add(area, "ID" & area.Width)
                area = Nothing
            End If
        Next

    End Sub
    ''' <summary>
    ''' Recipe keys come from Id, the value ResetGame and CreateAdventurerFromRecipe look up and
    ''' LoadState and SaveState write as enabled ids.
    ''' </summary>
    Private Sub LoadRecipes(ByVal data As String)
        Dim lines As String() = data.Replace(vbCrLf, vbCr).Split(CChar(vbCr))
        For i As Integer = 1 To lines.Count
            If lines(i - 1) <> "" Then
                Dim recipe As New MovieRecord
                recipe.Parse(lines(i - 1))
                recipes.Add(recipe, "ID" & recipe.Id)
                recipe = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' Creates every collection empty and sets the counters as ResetGame does. No unit exists until
    ''' ResetGame, LoadState or AddAdventurer adds one.
    ''' </summary>
    Public Sub New()
        recipes = New Collection
        areas = New Collection
        growthTables = New Collection
        items = New Collection
        monsters = New Collection

        recruitedCount = 1
        turn = 0
        adventurers = New Collection
        craftingQueue = New Collection

    End Sub

End Class
