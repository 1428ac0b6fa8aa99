Public Class CaveState
    Private partyMembers As New Collection 'プレイヤーの情報
    Private placements As New Collection
    Private markCounts As New Collection '円盤石
    Private marks As New Collection
    Private tiles As New Collection
    Private stones As New Collection
    Private talismans As New Collection

    Public Function CanEnterCave() As Boolean
        Dim result As Boolean = True

        If GameData.Text.EndingFlag = False Then
            For Each member As StatBlock2 In partyMembers
                With member
                    If .Stamina < 100 Then result = False : Exit For
                End With
            Next
        Else
            result = False
        End If

        If result = True Then
            For Each placement As DeviceState In placements
                With placement
                    If .Value2 = 0 Then result = False : Exit For
                End With
            Next
        End If

        Return result
    End Function

    'プレイヤーパートの初期化------------------------------------------------------------------------
    Private Function IsChannelFlagged(ByVal ownerId As Integer, ByVal actionId As Integer) As Boolean
        Dim result As Boolean = False
        For Each channel As ChannelSet In markCounts
            If channel.Value2 = ownerId AndAlso channel.Value3 = actionId Then result = channel.Flag : Exit For
        Next
        Return result
    End Function

    Public Function GetAvailableActions(ByVal ownerId As Integer) As Collection
        Dim result As New Collection, member As StatBlock2 = DirectCast(partyMembers("ID" & ownerId), StatBlock2), threshold As Integer
        If CountPlacementsOf(ownerId) >= 5 Then Return result

        For Each placement As DeviceState In placements
            If placement.Value2 = 0 Then
                If IsChannelFlagged(ownerId, placement.Value1) = True Then Continue For

                Dim item As ItemRecord2 = GameData.Index.GetTradeGood(placement.Value1), category As TextRecord = GameData.Index.GetTradeGoodCategory(item.Category), basePrice As Integer = GetBasePrice(placement.Value1), available As Boolean = False
                If item.FirstPrerequisiteId = 0 AndAlso item.SecondPrerequisiteId = 0 Then
                    available = True
                Else
                    Select Case GameData.Text.PlayType
                        Case 0 : threshold = 1
                        Case 1 : threshold = 100
                        Case 2 : threshold = 400
                        Case 3 : threshold = 1000
                        Case 4 : threshold = 2500
                    End Select
                    Dim hasFirst, hasSecond As Boolean
                    hasFirst = HasPlacement(ownerId, item.FirstPrerequisiteId) : hasSecond = HasPlacement(ownerId, item.SecondPrerequisiteId)
                    If hasFirst = False Then
                        For Each channel As ChannelSet In markCounts
                            With channel
                                If .Value2 = ownerId AndAlso .Value3 = item.FirstPrerequisiteId Then
                                    If .Value4 >= threshold Then hasFirst = True
                                    Exit For
                                End If
                            End With
                        Next
                    End If
                    If hasSecond = False Then
                        For Each channel As ChannelSet In markCounts
                            With channel
                                If .Value2 = ownerId AndAlso .Value3 = item.SecondPrerequisiteId Then
                                    If .Value4 >= threshold Then hasSecond = True
                                    Exit For
                                End If
                            End With
                        Next
                    End If

                    If hasFirst = True AndAlso hasSecond = True Then available = True
                End If

                If available = True Then
                    Select Case item.Category
                        Case 1 : If item.RequiredTechLevel > member.Defense Then available = False
                        Case 2 : If item.RequiredTechLevel > member.Speed Then available = False
                        Case 3 : If item.RequiredTechLevel > member.Range Then available = False
                        Case 4 : If item.RequiredTechLevel > member.Morale Then available = False
                        Case 5 : If item.RequiredTechLevel > member.Health Then available = False
                    End Select
                End If

                If available = True Then 'リストに表示
                    Dim listRow As New Row(2)
                    listRow.SetCell(0, item.Name) '名前
                    listRow.SetCell(1, item.BasePrice)
                    listRow.SetCell(2, placement.Value4)

                    result.Add(listRow)

                    For Each channel As ChannelSet In markCounts
                        If channel.Value2 = ownerId AndAlso channel.Value3 = placement.Value1 Then channel.Flag = True : Exit For
                    Next
                End If

            End If
        Next

        Return result
    End Function

    Public Function GetPlacedRows() As ArrayList
        Dim result As New ArrayList, listRow As Row
        For Each placement As DeviceState In placements
            With placement
                If .Value2 > 0 Then
                    Dim item As ItemRecord2 = GameData.Index.GetTradeGood(.Value1), category As TextRecord = GameData.Index.GetTradeGoodCategory(item.Category)
                    listRow = New Row(8)
                    listRow.SetCell(0, item.Name) : If .Value2 > 0 Then listRow.SetCell(1, GetLocaleName(.Value2)) Else listRow.SetCell(1, "")
                    listRow.SetCell(2, ComputeScaledValue(.Value4, .Value6)) : listRow.SetCell(3, .Value6) : listRow.SetCell(4, item.BasePrice) : listRow.SetCell(5, .Value5) : listRow.SetCell(6, category.Text)
                    listRow.SetCell(7, item.RequiredTechLevel) : listRow.SetCell(8, .Value1)
                    result.Add(listRow)
                End If
            End With
        Next
        Return result
    End Function

    Public Function GetPartyRows() As ArrayList
        Dim result As New ArrayList, listRow As Row
        For Each member As StatBlock2 In partyMembers
            With member
                Dim record As ExtendedRecord = GameData.Index.GetIsland(.Attack)
                listRow = New Row(8)
                listRow.SetCell(0, record.Name) : listRow.SetCell(1, .Stamina) : listRow.SetCell(2, GetRankBonus(.Luck))
                listRow.SetCell(3, .Defense) : listRow.SetCell(4, .Speed) : listRow.SetCell(5, .Range) : listRow.SetCell(6, .Morale) : listRow.SetCell(7, .Health)
                listRow.SetCell(8, .Attack)
                result.Add(listRow)
            End With
        Next
        Return result
    End Function

    Public Function GetStoneGrade(ByVal tileValue As Integer) As Integer
        Dim result As Integer = 0
        For Each tile As SevenSlotState In tiles
            With tile
                If tileValue = .Value6 Then result = .Value2 : Exit For
            End With
        Next
        Return result
    End Function

    Public Function GetTileValue(ByVal tileId As Integer) As Integer
        Dim result As Integer = 0
        For Each tile As SevenSlotState In tiles
            With tile
                If .Value1 = tileId Then result = .Value2 : Exit For
            End With
        Next
        Return result
    End Function

    Public Function GetTileLevel(ByVal tileId As Integer) As Integer
        Dim result As Integer = 0
        For Each tile As SevenSlotState In tiles
            With tile
                If .Value1 = tileId Then result = .Value4 : Exit For
            End With
        Next
        Return result
    End Function

    Public Function GetStoneLabel(ByVal region As Integer, ByVal slot As Integer, ByRef stoneId As Integer) As String
        Dim result As String = ""
        For Each stone As SixSlotState In stones
            With stone
                If .Value1 = region AndAlso .Value2 = slot Then
                    stoneId = .Value4 : Dim line As RecordLine = GameData.Index.GetSeaMonster(.Value3) : result = line.Name : Exit For
                End If
            End With
        Next
        Return result
    End Function

    Public Function GetVariantText(ByVal region As Integer, ByVal slot As Integer, ByRef talismanId As Integer) As String
        Dim result As String = ""
        For Each talisman As SixSlotStore In talismans
            With talisman
                If .Value1 = region AndAlso .Value2 = slot Then
                    talismanId = .Value3 : Dim record As ElevenFieldRecord = GameData.Index.GetPirateShip(.Value5) : result = record.Name : Exit For
                End If
            End With
        Next
        Return result
    End Function

    Public Function GetTileDescription(ByVal level As Integer, ByVal grade As Integer, ByRef tileId As Integer, ByRef shipId As Integer) As String
        Dim result As String = ""
        For Each tile As SevenSlotState In tiles
            With tile
                If .Value4 = level AndAlso .Value5 = grade Then
                    tileId = .Value1 : Dim ship As ShipRecord = GameData.Index.GetItem(.Value2), caveDef As CaveDefinition = GameData.Index.GetCave(.Value6), record As ExtendedRecord = GameData.Index.GetIsland(caveDef.RegionId) : shipId = .Value2
                    result = record.Name & "の" & caveDef.Name & "にあるという" & vbCrLf & ship.Name
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    Public Sub MarkStoneUsed(ByVal stoneId As Integer)
        For Each stone As SixSlotState In stones
            With stone
                If .Value4 = stoneId Then .Flag6 = True : Exit For
            End With
        Next
    End Sub

    Public Sub MarkTalismanUsed(ByVal talismanId As Integer)
        For Each talisman As SixSlotStore In talismans
            With talisman
                If .Value3 = talismanId Then .Flag6 = True : Exit For
            End With
        Next
    End Sub

    Public Sub MarkTileUsed(ByVal tileId As Integer)
        For Each tile As SevenSlotState In tiles
            With tile
                If .Value1 = tileId Then .Flag3 = True : Exit For
            End With
        Next
    End Sub

    Public Function GetStoneLevel(ByVal stoneId As Integer) As Integer
        Dim result As Integer = 0
        For Each stone As SixSlotState In stones
            With stone
                If .Value4 = stoneId Then result = .Value1 : Exit For
            End With
        Next
        Return result
    End Function

    Public Function GetTalismanLevel(ByVal talismanId As Integer) As Integer
        Dim result As Integer = 0
        For Each talisman As SixSlotStore In talismans
            With talisman
                If .Value3 = talismanId Then result = .Value1 : Exit For
            End With
        Next
        Return result
    End Function

    Public Sub LockStone(ByVal stoneId As Integer)
        For Each stone As SixSlotState In stones
            With stone
                If .Value4 = stoneId Then .Flag5 = True : Exit For
            End With
        Next
    End Sub

    Public Sub LockTalisman(ByVal talismanId As Integer)
        For Each talisman As SixSlotStore In talismans
            With talisman
                If .Value3 = talismanId Then .Flag4 = True : Exit For
            End With
        Next
    End Sub

    Public Sub LockTile(ByVal tileId As Integer)
        For Each tile As SevenSlotState In tiles
            With tile
                If .Value1 = tileId Then .Flag7 = True : Exit For
            End With
        Next
    End Sub

    Public Function GetStoneSlot(ByVal stoneId As Integer) As Integer
        Dim result As Integer = 0
        For Each stone As SixSlotState In stones
            With stone
                If .Value4 = stoneId Then result = .Value3 : Exit For
            End With
        Next
        Return result
    End Function

    Public Function GetTalismanSlot(ByVal talismanId As Integer) As Integer
        Dim result As Integer = 0
        For Each talisman As SixSlotStore In talismans
            With talisman
                If .Value3 = talismanId Then result = .Value5 : Exit For
            End With
        Next
        Return result
    End Function

    Public Function FindFreeStoneIndex(ByVal region As Integer, ByRef isOpen As Boolean) As Integer
        Dim result As Integer = 0, locked As Boolean, slot As Integer = 1
        Do
            locked = False
            For Each stone As SixSlotState In stones
                With stone
                    If .Value1 = region AndAlso .Value2 = slot Then
                        If .Flag5 = False Then
                            If .Flag6 = True Then
                                isOpen = True : Exit For
                            Else
                                isOpen = False : Exit For
                            End If
                        Else
                            locked = True : Exit For
                        End If
                    End If
                End With
            Next
            If locked = False Then
                result = slot : Exit Do
            End If
            slot += 1
        Loop Until slot > 5
        Return result
    End Function

    Public Function FindFreeTalismanIndex(ByVal region As Integer, ByRef isOpen As Boolean) As Integer
        Dim result As Integer = 0, locked As Boolean, slot As Integer = 1
        Do
            locked = False
            For Each talisman As SixSlotStore In talismans
                With talisman
                    If .Value1 = region AndAlso .Value2 = slot Then
                        If .Flag4 = False Then
                            If .Flag6 = True Then
                                isOpen = True : Exit For
                            Else
                                isOpen = False : Exit For
                            End If
                        Else
                            locked = True : Exit For
                        End If
                    End If
                End With
            Next
            If locked = False Then
                result = slot : Exit Do
            End If
            slot += 1
        Loop Until slot > 5
        Return result
    End Function

    Public Function FindFreeTileIndex(ByVal level As Integer, ByRef isOpen As Boolean) As Integer
        Dim result As Integer = 0, locked As Boolean, grade As Integer = 2
        Do
            locked = False
            For Each tile As SevenSlotState In tiles
                With tile
                    If .Value4 = level AndAlso .Value5 = grade Then
                        If .Flag7 = False Then
                            If .Flag3 = True Then
                                isOpen = True : Exit For
                            Else
                                isOpen = False : Exit For
                            End If
                        Else
                            locked = True : Exit For
                        End If
                    End If
                End With
            Next
            If locked = False Then
                result = grade : Exit Do
            End If
            grade += 1
        Loop Until grade > 5
        Return result
    End Function
    '------------------------------------------------------------------------------------------------

    'プレイヤーパートの処理--------------------------------------------------------------------------------------------------------
    Public Function GetPlacementValue(ByVal placementId As Integer) As Integer
        Dim result As Integer = 0
        For Each placement As DeviceState In placements
            With placement
                If .Value1 = placementId Then
                    Dim item As ItemRecord2 = GameData.Index.GetTradeGood(.Value1)
                    result = item.BasePrice * (.Value6 + 1) ^ 2 * 5000
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    Public Function GetCostByGrade(ByVal ownerId As Integer) As Integer
        Dim result As Integer
        Select Case CountPlacementsOf(ownerId)
            Case 1 : result = 4
            Case 2 : result = 15
            Case 3 : result = 33
            Case 4 : result = 68
            Case Else : result = 0
        End Select
        Return result
    End Function

    Public Function GetBasePrice(ByVal placementId As Integer) As Integer
        Dim result As Integer = 0
        For Each placement As DeviceState In placements
            With placement
                If .Value1 = placementId Then
                    Dim item As ItemRecord2 = GameData.Index.GetTradeGood(.Value1)
                    result = item.BasePrice * 2500
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    Public Function HasMatchingPlacement(ByVal ownerId As Integer, ByVal placementId As Integer) As Boolean
        Dim result As Boolean = False
        For Each member As StatBlock2 In partyMembers
            With member
                If .Attack = ownerId Then
                    Dim item As ItemRecord2 = GameData.Index.GetTradeGood(placementId)
                    Select Case item.Category
                        Case 1 : If item.RequiredTechLevel <= .Defense Then result = True
                        Case 2 : If item.RequiredTechLevel <= .Speed Then result = True
                        Case 3 : If item.RequiredTechLevel <= .Range Then result = True
                        Case 4 : If item.RequiredTechLevel <= .Morale Then result = True
                        Case 5 : If item.RequiredTechLevel <= .Health Then result = True
                    End Select
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    Public Function CountPlacementsOf(ByVal ownerId As Integer) As Integer
        Dim result As Integer = 0
        For Each placement As DeviceState In placements
            With placement
                If .Value2 = ownerId Then result += 1
            End With
        Next
        Return result
    End Function

    Public Function HasPlacement(ByVal ownerId As Integer, ByVal placementId As Integer) As Boolean
        Dim result As Boolean = False
        For Each placement As DeviceState In placements
            With placement
                If .Value2 = ownerId AndAlso .Value1 = placementId Then result = True : Exit For
            End With
        Next
        Return result
    End Function

    Public Function CanAfford(ByVal ownerId As Integer) As Boolean
        Dim result As Boolean = False, threshold As Integer
        Dim requiredLevel As Integer = GetCostByGrade(ownerId)
        Dim member As StatBlock2 = DirectCast(partyMembers("ID" & ownerId), StatBlock2)
        If member.Stamina < requiredLevel Then Return False

        For Each placement As DeviceState In placements
            If placement.Value2 = 0 Then
                Dim item As ItemRecord2 = GameData.Index.GetTradeGood(placement.Value1), category As TextRecord = GameData.Index.GetTradeGoodCategory(item.Category), basePrice As Integer = GetBasePrice(placement.Value1), available As Boolean = False
                If item.FirstPrerequisiteId = 0 AndAlso item.SecondPrerequisiteId = 0 Then
                    available = True
                Else
                    Select Case GameData.Text.PlayType
                        Case 0 : threshold = 1
                        Case 1 : threshold = 100
                        Case 2 : threshold = 400
                        Case 3 : threshold = 1000
                        Case 4 : threshold = 2500
                    End Select
                    Dim hasFirst, hasSecond As Boolean
                    hasFirst = HasPlacement(ownerId, item.FirstPrerequisiteId) : hasSecond = HasPlacement(ownerId, item.SecondPrerequisiteId)
                    If hasFirst = False Then
                        For Each channel As ChannelSet In markCounts
                            With channel
                                If .Value2 = ownerId AndAlso .Value3 = item.FirstPrerequisiteId Then
                                    If .Value4 >= threshold Then hasFirst = True
                                    Exit For
                                End If
                            End With
                        Next
                    End If
                    If hasSecond = False Then
                        For Each channel As ChannelSet In markCounts
                            With channel
                                If .Value2 = ownerId AndAlso .Value3 = item.SecondPrerequisiteId Then
                                    If .Value4 >= threshold Then hasSecond = True
                                    Exit For
                                End If
                            End With
                        Next
                    End If

                    If hasFirst = True AndAlso hasSecond = True Then available = True
                End If

                If available = True Then
                    Select Case item.Category
                        Case 1 : If item.RequiredTechLevel > member.Defense Then available = False
                        Case 2 : If item.RequiredTechLevel > member.Speed Then available = False
                        Case 3 : If item.RequiredTechLevel > member.Range Then available = False
                        Case 4 : If item.RequiredTechLevel > member.Morale Then available = False
                        Case 5 : If item.RequiredTechLevel > member.Health Then available = False
                    End Select
                End If

                If available = True Then
                    result = True : Exit For
                End If

            End If
        Next

        Return result
    End Function

    Public Function GetAvailableRows(ByVal ownerId As Integer) As ArrayList
        Dim result As New ArrayList, member As StatBlock2 = DirectCast(partyMembers("ID" & ownerId), StatBlock2), threshold As Integer
        For Each placement As DeviceState In placements
            If placement.Value2 = 0 Then
                Dim item As ItemRecord2 = GameData.Index.GetTradeGood(placement.Value1), category As TextRecord = GameData.Index.GetTradeGoodCategory(item.Category), basePrice As Integer = GetBasePrice(placement.Value1), available As Boolean = False
                If item.FirstPrerequisiteId = 0 AndAlso item.SecondPrerequisiteId = 0 Then
                    available = True
                Else
                    Select Case GameData.Text.PlayType
                        Case 0 : threshold = 1
                        Case 1 : threshold = 100
                        Case 2 : threshold = 400
                        Case 3 : threshold = 1000
                        Case 4 : threshold = 2500
                    End Select
                    Dim hasFirst, hasSecond As Boolean
                    hasFirst = HasPlacement(ownerId, item.FirstPrerequisiteId) : hasSecond = HasPlacement(ownerId, item.SecondPrerequisiteId)
                    If hasFirst = False Then
                        For Each channel As ChannelSet In markCounts
                            With channel
                                If .Value2 = ownerId AndAlso .Value3 = item.FirstPrerequisiteId Then
                                    If .Value4 >= threshold Then hasFirst = True
                                    Exit For
                                End If
                            End With
                        Next
                    End If
                    If hasSecond = False Then
                        For Each channel As ChannelSet In markCounts
                            With channel
                                If .Value2 = ownerId AndAlso .Value3 = item.SecondPrerequisiteId Then
                                    If .Value4 >= threshold Then hasSecond = True
                                    Exit For
                                End If
                            End With
                        Next
                    End If

                    If hasFirst = True AndAlso hasSecond = True Then available = True
                End If

                If available = True Then
                    Select Case item.Category
                        Case 1 : If item.RequiredTechLevel > member.Defense Then available = False
                        Case 2 : If item.RequiredTechLevel > member.Speed Then available = False
                        Case 3 : If item.RequiredTechLevel > member.Range Then available = False
                        Case 4 : If item.RequiredTechLevel > member.Morale Then available = False
                        Case 5 : If item.RequiredTechLevel > member.Health Then available = False
                    End Select
                End If

                If available = True Then 'リストに表示
                    Dim listRow As New Row(7)
                    listRow.SetCell(0, 0) : listRow.SetCell(1, item.Name) : listRow.SetCell(2, category.Text) : listRow.SetCell(3, item.RequiredTechLevel) : listRow.SetCell(4, item.BasePrice) : listRow.SetCell(5, placement.Value4) : listRow.SetCell(6, basePrice)
                    If basePrice > GameData.Text.Money Then listRow.SetColor(6, "ff0000") '金額が超えれば赤い文字を表示する
                    listRow.SetCell(7, placement.Value1)

                    result.Add(listRow)
                End If
            End If
        Next

        Return result
    End Function

    Public Function GetPlacementRows(ByVal ownerId As Integer) As ArrayList
        Dim result As New ArrayList, listRow As Row, cost As Integer, item As ItemRecord2
        For Each placement As DeviceState In placements
            With placement
                If .Value2 = ownerId AndAlso .Value6 < 4 Then
                    item = GameData.Index.GetTradeGood(.Value1) : cost = GetPlacementValue(.Value1)
                    listRow = New Row(8)
                    listRow.SetCell(0, 0) : listRow.SetCell(1, item.Name) : listRow.SetCell(2, item.BasePrice) : listRow.SetCell(3, .Value6 + 1) : listRow.SetCell(4, ComputeScaledValue(.Value4, .Value6)) : listRow.SetCell(5, ComputeScaledValue(.Value4, .Value6 + 1))
                    listRow.SetCell(6, .Value5) : listRow.SetCell(7, cost)
                    If cost > GameData.Text.Money Then listRow.SetColor(7, "ff0000")
                    listRow.SetCell(8, .Value1)
                    result.Add(listRow)
                End If
            End With
        Next
        Return result
    End Function

    Public Function GetPlacementOffset(ByVal placementId As Integer) As Integer
        Dim result As Integer = 0
        For Each placement As DeviceState In placements
            With placement
                If .Value1 = placementId Then result = .Value5 : Exit For
            End With
        Next
        Return result
    End Function

    Public Function GetPlacementDetails(ByVal ownerId As Integer) As ArrayList
        Dim result As New ArrayList, listRow As Row, item As ItemRecord2
        For Each placement As DeviceState In placements
            With placement
                If .Value2 = ownerId Then
                    item = GameData.Index.GetTradeGood(.Value1) : listRow = New Row(2)
                    listRow.SetCell(0, .Value1) : listRow.SetCell(1, .Value5) : listRow.SetCell(2, item.BasePrice)
                    result.Add(listRow)
                End If
            End With
        Next
        Return result
    End Function

    Public Function GetPlacementState(ByVal placementId As Integer) As Integer
        Dim result As Integer = 0
        For Each placement As DeviceState In placements
            With placement
                If .Value1 = placementId Then result = .Value2 : Exit For
            End With
        Next
        Return result
    End Function

    Public Sub AddPartyCounter(ByVal ownerId As Integer, ByVal amount As Integer)
        For Each member As StatBlock2 In partyMembers
            With member
                If .Attack = ownerId Then .Stamina += amount : Exit For
            End With
        Next
    End Sub

    Public Sub SetPlacementValue(ByVal placementId As Integer, ByVal amount As Integer)
        For Each placement As DeviceState In placements
            With placement
                If .Value1 = placementId Then .Decrease5(amount) : Exit For
            End With
        Next
    End Sub

    Public Sub RaisePlacementCap(ByVal placementId As Integer, ByVal amount As Integer)
        Dim cap As Integer
        For Each placement As DeviceState In placements
            With placement
                If .Value1 = placementId Then
                    cap = CInt(GetPartyRankValue(.Value2))
                    If cap < .Value5 + amount Then amount = cap - .Value5
                    .Increase5(amount) : Exit For
                End If
            End With
        Next
    End Sub

    Public Sub ResetPlacement(ByVal placementId As Integer)
        For Each placement As DeviceState In placements
            With placement
                If .Value1 = placementId Then .Increment6() : Exit For
            End With
        Next
    End Sub

    Public Function FindPartyById(ByVal ownerId As Integer) As StatBlock2
        Dim result As StatBlock2 = DirectCast(partyMembers("ID" & ownerId), StatBlock2)
        Return result
    End Function

    Public Sub SetPlacementState(ByVal placementId As Integer, ByVal ownerId As Integer) 'キャラをパーティに定める
        For Each placement As DeviceState In placements
            With placement
                If .Value1 = placementId Then .Value2 = ownerId : .Flag = False : Exit For
            End With
        Next
    End Sub

    Public Function GetMarkRows(ByVal ownerId As Integer) As ArrayList
        Dim result As New ArrayList, category As TextRecord, listRow As Row, item As ItemRecord2
        For Each channel As ChannelSet In markCounts
            With channel
                If .Value2 = ownerId AndAlso .Value4 > 0 Then
                    item = GameData.Index.GetTradeGood(.Value3) : category = GameData.Index.GetTradeGoodCategory(item.Category) : listRow = New Row(5)
                    listRow.SetCell(0, GetPlacementName(.Value3)) : listRow.SetCell(1, GetLocaleName(GetPlacementState(.Value3))) : listRow.SetCell(2, .Value4) : listRow.SetCell(3, ComputeDistanceFactor(.Value3, ownerId)) : listRow.SetCell(4, category.Text) : listRow.SetCell(5, .Value3)
                    result.Add(listRow)
                End If
            End With
        Next

        Return result
    End Function

    Public Sub AddMarkCount(ByVal ownerId As Integer, ByVal actionId As Integer, ByVal amount As Integer)
        For Each channel As ChannelSet In markCounts
            With channel
                If .Value2 = ownerId AndAlso .Value3 = actionId Then .Value4 += amount : Exit For
            End With
        Next
    End Sub

    Public Function GetPlacementName(ByVal placementId As Integer) As String
        Dim result As String
        Try
            Dim item As ItemRecord2 = GameData.Index.GetTradeGood(placementId)
            result = item.Name
        Catch ex As Exception
            result = ""
        End Try

        Return result
    End Function

    Public Function ComputeScaledValue(ByVal baseValue As Integer, ByVal level As Integer) As Integer
        Dim result As Integer = CInt(Fix(baseValue * (1 + level * 0.6)))

        Return result
    End Function

    Public Function ComputeDistanceFactor(ByVal placementId As Integer, ByVal targetId As Integer) As Integer
        Dim result As Integer = 0, distance As Long, target As ExtendedRecord = GameData.Index.GetIsland(targetId)
        For Each placement As DeviceState In placements
            With placement
                If .Value1 = placementId Then
                    Dim owner As ExtendedRecord = GameData.Index.GetIsland(.Value2)
                    Dim dx As Long = Math.Abs(target.MapX - owner.MapX), dy As Long = Math.Abs(target.MapY - owner.MapY)
                    distance = System.Math.Sqrt(System.Math.Pow(dx, 2) + System.Math.Pow(dy, 2))
                    Dim squared As Long = System.Math.Pow(distance, 2), spread As Double = squared / 100000, factor As Double = distance / 350 * (1 + spread / 100)
                    Dim item As ItemRecord2 = GameData.Index.GetTradeGood(.Value1)
                    Select Case GameData.Text.PlayType
                        Case 0 : factor *= 3
                        Case 1 : factor *= 2
                        Case 2 : factor *= 1.5
                        Case 3 : factor *= 1.2
                        Case Else : factor *= 0.9
                    End Select
                    result = CInt(Fix(item.BasePrice * factor))
                    Exit For
                End If
            End With
        Next

        Return result
    End Function

    Public Function GetPartyRank(ByVal ownerId As Integer) As Integer
        Dim result As Integer = 0
        For Each member As StatBlock2 In partyMembers
            With member
                If .Attack = ownerId Then
                    result = .Luck : Exit For
                End If
            End With
        Next
        Return result
    End Function

    Public Function GetTierThreshold(ByVal tier As Integer) As Integer
        Dim result As Integer
        Select Case tier
            Case 0 : result = 50000
            Case 1 : result = 100000
            Case 2 : result = 250000
            Case 3 : result = 500000
            Case Else : result = 0
        End Select
        Return result
    End Function

    Public Function GetRankBonus(ByVal rank As Integer) As Integer
        Dim result As Integer
        Select Case rank
            Case 1 : result = 100
            Case 2 : result = 200
            Case 3 : result = 350
            Case 4 : result = 500
            Case Else : result = 50
        End Select
        Return result
    End Function

    Public Function GetPartyCounter(ByVal ownerId As Integer) As Integer
        Dim result As Integer = 0
        For Each member As StatBlock2 In partyMembers
            With member
                If .Attack = ownerId Then
                    result = .Charisma : Exit For
                End If
            End With
        Next
        Return result
    End Function

    Public Function GetTierLimits(ByVal tier As Integer, ByRef slots As Integer) As Integer
        Dim result As Integer
        Select Case tier
            Case 0 : result = 10000 : slots = 2
            Case 1 : result = 25000 : slots = 4
            Case 2 : result = 50000 : slots = 6
            Case 3 : result = 100000 : slots = 8
            Case 4 : result = 250000 : slots = 10
            Case 5 : result = 500000 : slots = 12
            Case 6 : result = 1000000 : slots = 14
            Case 7 : result = 2500000 : slots = 16
            Case Else : result = 0
        End Select
        Return result
    End Function

    Public Sub IncrementPartyTally(ByVal ownerId As Integer, ByVal amount As Integer)
        For Each member As StatBlock2 In partyMembers
            With member
                If .Attack = ownerId Then
                    .Charisma += 1
                    .Stamina += amount
                    Exit For
                End If
            End With
        Next
    End Sub

    Public Sub IncrementPartyRank(ByVal ownerId As Integer)
        For Each member As StatBlock2 In partyMembers
            With member
                If .Attack = ownerId Then .Luck += 1 : Exit For
            End With
        Next
    End Sub

    Public Function GetPartyRankValue(ByVal ownerId As Integer) As Object
        Dim result As Object
        Try
            Dim member As StatBlock2 = DirectCast(partyMembers("ID" & ownerId), StatBlock2)
            result = GetRankBonus(member.Luck)
        Catch ex As Exception
            result = 100
        End Try
        Return result
    End Function

    Public Function GetTileSlot(ByVal shipId As Integer) As Integer
        Dim result As Integer = 0
        For Each tile As SevenSlotState In tiles
            With tile
                If .Value2 = shipId Then
                    result = .Value6 : Exit For
                End If
            End With
        Next

        Return result
    End Function

    Public Function BuildPartyRecord(ByVal ownerId As Integer) As Row
        Dim result As New Row(11), index As Integer
        For Each member As StatBlock2 In partyMembers
            With member
                If .Attack = ownerId Then
                    result.SetCell(0, .Stamina) : result.SetCell(1, .Defense) : result.SetCell(2, .Speed) : result.SetCell(3, .Range) : result.SetCell(4, .Morale) : result.SetCell(5, .Health) : result.SetCell(6, GetRankBonus(.Luck))
                    index = 7
                    For Each placement As DeviceState In placements
                        With placement
                            If .Value2 = ownerId Then
                                result.SetCell(index, .Value1) : index += 1
                            End If
                        End With
                    Next
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    Public Function BuildEquipmentRecord(ByVal ownerId As Integer) As Row
        Dim result As New Row(17), index As Integer = 0, voyageRow As Row
        For Each placement As DeviceState In placements
            With placement
                If .Value2 = ownerId Then
                    result.SetCell(index, GetPlacementName(.Value1)) : result.SetCell(index + 1, ComputeScaledValue(.Value4, .Value6)) : result.SetCell(index + 2, .Value5) : index += 3
                End If
            End With
        Next
        index = 15 : voyageRow = GameData.CurrentVoyage.GetUnitNames(ownerId)
        result.SetCell(index, voyageRow.Cell(0)) : result.SetCell(index + 1, voyageRow.Cell(1)) : result.SetCell(index + 2, voyageRow.Cell(2))
        Return result
    End Function

    Public Function GetLocaleName(ByVal ownerId As Integer) As String
        Dim result As String, record As ExtendedRecord = GameData.Index.GetIsland(ownerId)
        result = record.Name
        Return result
    End Function

    Public Function GetRankSlotCount(ByVal rank As Integer) As Integer
        Dim result As Integer

        Select Case rank
            Case 1 : result = 3
            Case 2 : result = 6
            Case 3 : result = 9
            Case 4 : result = 12
            Case 5 : result = 15
            Case Else : result = 0
        End Select

        Return result
    End Function

    Public Function GetRankCost(ByVal rank As Integer) As Integer
        Dim result As Integer

        Select Case rank
            Case 1 : result = 0
            Case 2 : result = 10000
            Case 3 : result = 50000
            Case 4 : result = 100000
            Case 5 : result = 250000
            Case Else : result = 0
        End Select

        Return result
    End Function

    Public Function GetRegionMarks(ByVal regionId As Integer) As ArrayList
        Dim result As New ArrayList, listRow As Row, shipId As Integer, ship As ShipRecord
        Dim caves As Collection = GameData.Index.GetCaves()

        For Each caveDef As CaveDefinition In caves
            With caveDef
                If .RegionId = regionId AndAlso .Rank = 1 Then
                    listRow = New Row(5)
                    listRow.SetCell(0, 0) : listRow.SetCell(1, .Name) : listRow.SetCell(2, GetRankSlotCount(.Rank)) : listRow.SetCell(3, GetRankCost(.Rank))
                    If GameData.Text.ContainsTownTarget(.Id) = True Then
                        shipId = GameData.Text.GetTargetValue(.Id)
                        If shipId > 0 AndAlso GameData.Player.HasItemEntry(shipId) = False Then
                            ship = GameData.Index.GetItem(shipId) : listRow.SetCell(4, ship.Name)
                        Else
                            listRow.SetCell(4, "")
                        End If
                    Else
                        listRow.SetCell(4, "")
                    End If
                    listRow.SetCell(5, .Id)
                    result.Add(listRow)
                End If
            End With
        Next

        Return result
    End Function

    Private Sub ClearAll()
        partyMembers.Clear() : placements.Clear() : markCounts.Clear() : marks.Clear()
        tiles.Clear() : stones.Clear() : talismans.Clear()
    End Sub

    Public Function SerializeState() As String 'テキスト化
        Dim parts(6) As String
        For Each member As StatBlock2 In partyMembers
            parts(0) &= member.Serialize & ":"
        Next
        parts(0) = Calc.TrimLastChar(parts(0))
        For Each placement As DeviceState In placements
            parts(1) &= placement.Serialize & ":"
        Next
        parts(1) = Calc.TrimLastChar(parts(1))
        For Each channel As ChannelSet In markCounts
            parts(2) &= channel.Serialize & ":"
        Next
        parts(2) = Calc.TrimLastChar(parts(2))
        For Each entry As Mark In marks
            parts(3) &= entry.epg & ":"
        Next
        parts(3) = Calc.TrimLastChar(parts(3))
        For Each tile As SevenSlotState In tiles
            parts(4) &= tile.Serialize & ":"
        Next
        parts(4) = Calc.TrimLastChar(parts(4))
        For Each stone As SixSlotState In stones
            parts(5) &= stone.Serialize & ":"
        Next
        parts(5) = Calc.TrimLastChar(parts(5))
        For Each talisman As SixSlotStore In talismans
            parts(6) &= talisman.Serialize & ":"
        Next
        parts(6) = Calc.TrimLastChar(parts(6))
        Dim result As String = String.Join("/", parts)
        Return result
    End Function

    Public Sub DeserializeState(ByVal data As String) '機能ごとのデータに分ける
        Dim sections() As String = data.Split("/"c)
        ClearAll()

        Dim fields() As String = sections(0).Split(":"c) 'プレイヤー
        For i As Integer = 0 To fields.Length - 1
            If fields(i) <> "" Then
                Dim member As New StatBlock2("", fields(i))
                partyMembers.Add(member, "ID" & member.Attack)
            End If
        Next

        fields = sections(1).Split(":"c)
        For i As Integer = 0 To fields.Length - 1
            If fields(i) <> "" Then
                Dim placement As New DeviceState("", fields(i))
                placements.Add(placement, "ID" & placement.Value1)
            End If
        Next

        fields = sections(2).Split(":"c)
        For i As Integer = 0 To fields.Length - 1
            If fields(i) <> "" Then
                Dim channel As New ChannelSet("", fields(i))
                markCounts.Add(channel, "ID" & channel.Value1)
            End If
        Next

        fields = sections(3).Split(":"c)
        For i As Integer = 0 To fields.Length - 1
            If fields(i) <> "" Then
                Dim entry As New Mark("", fields(i))
                marks.Add(entry)
            End If
        Next

        fields = sections(4).Split(":"c)
        For i As Integer = 0 To fields.Length - 1
            If fields(i) <> "" Then
                Dim tile As New SevenSlotState("", fields(i))
                tiles.Add(tile, "ID" & tile.Value1)
            End If
        Next

        fields = sections(5).Split(":"c)
        For i As Integer = 0 To fields.Length - 1
            If fields(i) <> "" Then
                Dim stone As New SixSlotState("", fields(i))
                stones.Add(stone, CStr(stone.Value4))
            End If
        Next

        fields = sections(6).Split(":"c)
        For i As Integer = 0 To fields.Length - 1
            If fields(i) <> "" Then
                Dim talisman As New SixSlotStore("", fields(i))
                talismans.Add(talisman, "ID" & talisman.Value3)
            End If
        Next
    End Sub

    Public Sub GenerateCave(ByVal seed As Integer, ByVal tileSeed As Integer, ByVal voyageName As String)
        ClearAll()
        Dim tileSet1(19), tileSet2(19), tileSet3(19), tileSet4(19), tileSet5(19) As Integer

        Dim member As StatBlock2, placement As DeviceState, channel As ChannelSet, tile As SevenSlotState

        Dim tileSeedValue As Integer

        Dim seeds() As Integer = Calc.RandomInts(15, 1, 10000000, If(seed = 0, 10000001, seed))
        Dim stoneSet1() As Integer = Calc.RandomSpread(20, 1, 5, seeds(0)) : Dim stoneSet2() As Integer = Calc.RandomSpread(20, 6, 11, seeds(6)) : Dim stoneSet3() As Integer = Calc.RandomSpread(20, 12, 17, seeds(7))
        Dim stoneSet4() As Integer = Calc.RandomSpread(20, 18, 23, seeds(8)) : Dim stoneSet5() As Integer = Calc.RandomSpread(20, 24, 29, seeds(9))
        For region As Integer = 1 To 20
            For slot As Integer = 1 To 5
                Dim stone As New SixSlotState("ID" & ((region - 1) * 5 + slot)) : With stone
                    .Value4 = ((region - 1) * 5 + slot) : .Value1 = region : .Value2 = slot
                    Select Case slot
                        Case 1 : .Value3 = stoneSet1(region - 1)
                        Case 2 : .Value3 = stoneSet2(region - 1)
                        Case 3 : .Value3 = stoneSet3(region - 1)
                        Case 4 : .Value3 = stoneSet4(region - 1)
                        Case 5 : .Value3 = stoneSet5(region - 1)
                    End Select : End With
                stones.Add(stone, "ID" & stone.Value4)
            Next
        Next
        Dim talismanGroup1(19) As Integer, talismanGroup2(19) As Integer, talismanGroup3(19) As Integer, talismanGroup4(19) As Integer, talismanGroup5(19) As Integer
        For i As Integer = 1 To 100
            Select Case (i - 1) Mod 5
                Case 0 : talismanGroup1((i - 1) \ 5) = i
                Case 1 : talismanGroup2((i - 1) \ 5) = i
                Case 2 : talismanGroup3((i - 1) \ 5) = i
                Case 3 : talismanGroup4((i - 1) \ 5) = i
                Case 4 : talismanGroup5((i - 1) \ 5) = i
            End Select
        Next

        Dim talismanValues1() As Integer = Calc.Shuffle(talismanGroup1, seeds(10)), talismanValues2() As Integer = Calc.Shuffle(talismanGroup2, seeds(11)), talismanValues3() As Integer = Calc.Shuffle(talismanGroup3, seeds(12))
        Dim talismanValues4() As Integer = Calc.Shuffle(talismanGroup4, seeds(13)), talismanValues5() As Integer = Calc.Shuffle(talismanGroup5, seeds(14))
        For region As Integer = 1 To 20
            For slot As Integer = 1 To 5
                Dim talisman As New SixSlotStore("ID" & ((region - 1) * 5 + slot)) : With talisman
                    .Value3 = ((region - 1) * 5 + slot) : .Value1 = region : .Value2 = slot
                    Select Case slot
                        Case 1 : .Value5 = talismanValues1(region - 1)
                        Case 2 : .Value5 = talismanValues2(region - 1)
                        Case 3 : .Value5 = talismanValues3(region - 1)
                        Case 4 : .Value5 = talismanValues4(region - 1)
                        Case 5 : .Value5 = talismanValues5(region - 1)
                    End Select : End With
                talismans.Add(talisman, "ID" & talisman.Value3)
            Next
        Next

        For i As Integer = 1 To 100
            Select Case i Mod 5
                Case 0 : tileSet5((i - 1) \ 5) = i
                Case 1 : tileSet1((i - 1) \ 5) = i
                Case 2 : tileSet2((i - 1) \ 5) = i
                Case 3 : tileSet3((i - 1) \ 5) = i
                Case 4 : tileSet4((i - 1) \ 5) = i
            End Select
        Next

        tileSeedValue = If(tileSeed = 0, 10000001, tileSeed) : Dim tileValues1() As Integer = Calc.Shuffle(tileSet1, tileSeedValue) : Dim tileValues2() As Integer = Calc.Shuffle(tileSet2, seeds(1))
        Dim tileValues3() As Integer = Calc.Shuffle(tileSet3, seeds(2)) : Dim tileValues4() As Integer = Calc.Shuffle(tileSet4, seeds(3)) : Dim tileValues5() As Integer = Calc.Shuffle(tileSet5, seeds(4))
        Dim count1 As Integer = 0, count2 As Integer = 0, count3 As Integer = 0, count4 As Integer = 0, count5 As Integer = 0
        Dim levels() As Integer = Calc.Shuffle(Calc.Sequence(1, 20), seeds(5))

        For shipId As Integer = 326 To 415 'AからEタイプの洞窟データの初期化
            Dim ship As ShipRecord = GameData.Index.GetItem(shipId) : tile = New SevenSlotState("ID" & shipId)
            With tile
                .Value2 = shipId : .Value1 = shipId - 325 : .Value5 = ship.Rank
                Select Case .Value5
                    Case 1 : .Value6 = tileValues1(count1) : count1 += 1
                    Case 2 : .Value6 = tileValues2(count2) : .Value4 = levels(count2) : count2 += 1
                    Case 3 : .Value6 = tileValues3(count3) : .Value4 = levels(count3) : count3 += 1
                    Case 4 : .Value6 = tileValues4(count4) : .Value4 = levels(count4) : count4 += 1
                    Case 5 : .Value6 = tileValues5(count5) : .Value4 = levels(count5) : count5 += 1
                End Select : End With
            tiles.Add(tile, "ID" & tile.Value1)
        Next

        For itemId As Integer = 1 To 100
            placement = New DeviceState("ID" & itemId)
            Dim item As ItemRecord2 = GameData.Index.GetTradeGood(itemId)
            With placement
                .Value1 = itemId : .Value2 = 0 : .Flag = False : .Value4 = item.BaseOutput
            End With
            placements.Add(placement, "ID" & itemId)
        Next

        For ownerId As Integer = 1 To 20
            For actionId As Integer = 1 To 100
                channel = New ChannelSet("ID" & ((ownerId - 1) * 100 + actionId)) : With channel
                    .Value1 = ((ownerId - 1) * 100 + actionId) : .Value2 = ownerId : .Value3 = actionId : .Value4 = 0
                End With
                markCounts.Add(channel, "ID" & channel.Value1)
            Next
        Next

        If seed = 0 Then
            Dim records As Collection = GameData.Index.GetIslands()
            For Each record As ExtendedRecord In records
                With record
                    member = New StatBlock2("ID" & .Id) : member.Attack = .Id : member.Defense = .FloraFaunaTechnology : member.Speed = .FoodProcessingTechnology : member.Range = .MineralTechnology
                    member.Morale = .JewelryTechnology : member.Health = .MetalworkingTechnology : member.Armor = .FloraFaunaAptitude : member.Accuracy = .FoodProcessingAptitude : member.Evasion = .MineralAptitude : member.Training = .JewelryAptitude : member.Supply = .MetalworkingAptitude
                    member.Stamina = 0
                    partyMembers.Add(member, "ID" & member.Attack) : SetPlacementState(.SpecialtyGoodId, .Id) : RaisePlacementCap(.SpecialtyGoodId, 100)
                End With
            Next
            GameData.CurrentVoyage.InitializeSquad(0, voyageName)
        Else
            Dim highMin As Integer = 2, highMax As Integer = 25, lowMin As Integer = 1, lowMax As Integer = 10, memberSeeds() As Integer = Calc.RandomInts(11, 1, 10000000, seed)
            Dim defenses() As Integer = Calc.RandomInts(20, highMin, highMax, memberSeeds(0)), speeds() As Integer = Calc.RandomInts(20, highMin, highMax, memberSeeds(1)), ranges() As Integer = Calc.RandomInts(20, highMin, highMax, memberSeeds(2)), morales() As Integer = Calc.RandomInts(20, highMin, highMax, memberSeeds(3)), healths() As Integer = Calc.RandomInts(20, highMin, highMax, memberSeeds(4))
            Dim armors() As Integer = Calc.RandomInts(20, lowMin, lowMax, memberSeeds(5)), accuracies() As Integer = Calc.RandomInts(20, lowMin, lowMax, memberSeeds(6)), evasions() As Integer = Calc.RandomInts(20, lowMin, lowMax, memberSeeds(7)), trainings() As Integer = Calc.RandomInts(20, lowMin, lowMax, memberSeeds(8)), supplies() As Integer = Calc.RandomInts(20, lowMin, lowMax, memberSeeds(9))
            Dim startPlacements() As Integer = Calc.RandomSpread(20, 1, 37, memberSeeds(10)) '仲間になるキャラの初期化

            For memberIndex As Integer = 0 To 19
                Dim newMember As New StatBlock2("ID" & (memberIndex + 1)) : With newMember
                    .Attack = memberIndex + 1 : .Defense = defenses(memberIndex) : .Speed = speeds(memberIndex) : .Range = ranges(memberIndex) : .Morale = morales(memberIndex) : .Health = healths(memberIndex)
                    .Armor = armors(memberIndex) : .Accuracy = accuracies(memberIndex) : .Training = trainings(memberIndex) : .Supply = supplies(memberIndex) : .Evasion = evasions(memberIndex)
                    .Stamina = 0 : .Luck = 0
                End With
                partyMembers.Add(newMember, "ID" & (memberIndex + 1)) : SetPlacementState(startPlacements(memberIndex), memberIndex + 1) : RaisePlacementCap(startPlacements(memberIndex), 100)
            Next
            GameData.CurrentVoyage.InitializeSquad(0, voyageName)
        End If

        Dim markSeeds() As Integer = Calc.RandomInts(100, 1, 10000000, If(seed = 0, 10000001, seed)) '円盤石の初期化
        Dim caves As Collection = GameData.Index.GetCaves() : Dim effects() As Integer, values() As Integer

        For Each caveDef As CaveDefinition In caves
            With caveDef
                effects = Calc.Shuffle(Calc.Sequence(1, 29), markSeeds(.Id - 1)) : values = Calc.Shuffle(Calc.Sequence(1, 35), markSeeds(.Id - 1))
                For index As Integer = 0 To effects.Length - 1
                    Dim newMark As New Mark("ID" & .Id) : newMark.gsj = .Id : newMark.gsk = effects(index) : newMark.gsl = values(index)
                    marks.Add(newMark)
                Next
            End With
        Next
    End Sub

    Public Sub AssignTileSlots()
        Dim seeds() As Integer = Calc.RandomInts(15, 1, 10000000, 1), count2 As Integer, count3 As Integer, count4 As Integer, count5 As Integer
        Dim tile As SevenSlotState
        Dim tileSet1(19) As Integer, tileSet2(19) As Integer, tileSet3(19) As Integer, tileSet4(19) As Integer, tileSet5(19) As Integer
        For i As Integer = 1 To 100
            Select Case i Mod 5
                Case 0 : tileSet5((i - 1) \ 5) = i
                Case 1 : tileSet1((i - 1) \ 5) = i
                Case 2 : tileSet2((i - 1) \ 5) = i
                Case 3 : tileSet3((i - 1) \ 5) = i
                Case 4 : tileSet4((i - 1) \ 5) = i
            End Select
        Next
        Dim tileValues2() As Integer = Calc.Shuffle(tileSet2, seeds(1)), tileValues3() As Integer = Calc.Shuffle(tileSet3, seeds(2)), tileValues4() As Integer = Calc.Shuffle(tileSet4, seeds(3)), tileValues5() As Integer = Calc.Shuffle(tileSet5, seeds(4))

        count2 = 0 : count3 = 0 : count4 = 0 : count5 = 0
        Dim levels() As Integer = Calc.Shuffle(Calc.Sequence(1, 20), seeds(5))

        For shipId As Integer = 336 To 415
            Dim ship As ShipRecord = GameData.Index.GetItem(shipId) : tile = DirectCast(tiles("ID" & (shipId - 325)), SevenSlotState)
            With tile
                Select Case .Value5
                    Case 1
                    Case 2 : .Value6 = tileValues2(count2) : .Value4 = levels(count2) : count2 += 1
                    Case 3 : .Value6 = tileValues3(count3) : .Value4 = levels(count3) : count3 += 1
                    Case 4 : .Value6 = tileValues4(count4) : .Value4 = levels(count4) : count4 += 1
                    Case 5 : .Value6 = tileValues5(count5) : .Value4 = levels(count5) : count5 += 1
                End Select
            End With
        Next
    End Sub

    Public Function GetMarkValue(ByVal caveId As Integer, ByVal effectId As Integer) As Integer
        Dim result As Integer = 0
        For Each entry As Mark In marks
            With entry
                If .gsj = caveId AndAlso .gsk = effectId Then result = .gsl : Exit For
            End With
        Next
        Return result
    End Function

    Public Function IsMarkFlagged(ByVal caveId As Integer, ByVal effectId As Integer) As Boolean
        Dim result As Boolean = False
        For Each entry As Mark In marks
            With entry
                If .gsj = caveId AndAlso .gsk = effectId Then result = .gsm : Exit For
            End With
        Next
        Return result
    End Function

    Public Sub SetMarkFlag(ByVal caveId As Integer, ByVal effectId As Integer)
        For Each entry As Mark In marks
            With entry
                If .gsj = caveId AndAlso .gsk = effectId Then .gsm = True : Exit For
            End With
        Next
    End Sub

    Public Function GetMarkRowsForCave(ByVal caveId As Integer) As ArrayList
        Dim result As New ArrayList, flag As FlagRecord, listRow As Row
        For Each entry As Mark In marks
            With entry
                If .gsj = caveId AndAlso .gsk <> 13 AndAlso .gsm = True Then
                    flag = GameData.Index.GetDiskStoneEffect(.gsk) : listRow = New Row(3)
                    listRow.SetCell(0, 0) : listRow.SetCell(1, flag.Text & "の円盤石") : listRow.SetCell(2, GetTalismanEffectText(.gsk))
                    listRow.SetCell(3, .gsk)
                    result.Add(listRow)
                End If
            End With
        Next
        Return result
    End Function

    Public Function GetTalismanEffectText(ByVal effectId As Integer) As String
        Dim result As String = ""
        Select Case effectId
            Case 1 : result = "モンスターのいる地点に瞬間移動する"
            Case 2 : result = "強制的に洞窟から脱出する"
            Case 3 : result = "洞窟の入り口に移動する"
            Case 4 : result = "洞窟のどこかに移動する"
            Case 5 : result = "宝箱の位置に移動する"
            Case 6 : result = "洞窟の全貌がわかる"

            Case 7 : result = "売却アイテムに変化する"
            Case 8 : result = "モンスターの位置がわかる"
            Case 9 : result = "洞窟内のモンスターを全ていなくする"
            Case 10 : result = "洞窟内の罠を全てなくす"
            Case 11 : result = "食料がランダムに増える"
            Case 12 : result = "全員の体力が全回復する"
            Case 13 : result = "識別された好きな円盤石にできる"
            Case 14 : result = "円盤石を別の円盤石にする"

            Case 15 : result = "ランダムにアイテムに変化する"
            Case 16 : result = "一定時間、モンスターを眠らせる"
            Case 17 : result = "洞窟に罠が増える"
            Case 18 : result = "所持アイテムを一つ失う"
            Case 19 : result = "一定時間、足が遅くなる"
            Case 20 : result = "一定時間、円盤石を割れなくなる"
            Case 21 : result = "一定時間、睡眠状態になる"
            Case 22 : result = "一定時間、混乱状態になる"
            Case 23 : result = "アイテムを識別できる"

            Case 24 : result = "アイテムを一つ失う代わりにモンスターを一匹減らす"
            Case 25 : result = "呪われたアイテムを一つ解除する"
            Case 26 : result = "選択したアイテムが呪われる"
            Case 27 : result = "選択したアイテムを失う"
            Case 28 : result = "指定したアイテムに変化する"
            Case 29 : result = "壊れたアイテムを再生する"
        End Select
        Return result
    End Function

    Public Sub AdvancePlacementWear()
        Dim stepSize As Integer
        Select Case GameData.Text.PlayType
            Case 0 : stepSize = 10
            Case 1 : stepSize = 15
            Case 2 : stepSize = 20
            Case 3 : stepSize = 30
            Case Else : stepSize = 40
        End Select
        Dim cap As Integer, gain As Integer, quotient As Integer
        For Each placement As DeviceState In placements
            With placement
                If .Value2 > 0 Then
                    gain = ComputeScaledValue(.Value4, .Value6) + .Value7
                    If gain < stepSize Then .Value7 = gain : gain = 0 Else quotient = gain \ stepSize : .Value7 = gain Mod stepSize : gain = quotient
                    cap = CInt(GetPartyRankValue(.Value2))
                    If cap < .Value5 + gain Then gain = cap - .Value5
                    If gain > 0 Then .Value5 += gain
                End If
            End With
        Next
    End Sub
End Class
