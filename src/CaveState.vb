''' <summary>
''' Holds the world state of islands, their specialty trade goods, per-island sales tallies, disk
''' stones and three kinds of request (monster hunts, pirate hunts and item searches), and builds
''' queries and display rows from it. GenerateWorld or DeserializeState fills the seven collections
''' after ClearAll empties them, and SerializeState writes them back as seven '/'-separated
''' sections. Most other members scan one collection, match on ids and return 0, an empty string or
''' False when nothing matches. Static data comes from GameData.Index, while GameData.Text supplies
''' PlayType and Money, so difficulty changes thresholds, prices and production steps. A good with
''' IslandId 0 is undeveloped; development, commerce and port investment, and donations change the
''' records, and each ProduceGoods call adds stock up to warehouse capacity.
''' </summary>
Public Class CaveState
    ''' <summary>
    ''' Island records (StatBlock2) keyed "ID" &amp; IslandId; GetIsland, GetIslandWarehouseCapacity
    ''' and the development queries look islands up by that key form.
    ''' </summary>
    Private islands As New Collection 'プレイヤーの情報
    ''' <summary>
    ''' One DeviceState per trade good, keyed "ID" &amp; GoodId, so each good id appears only once;
    ''' IslandId 0 marks a good that no island produces yet.
    ''' </summary>
    Private specialtyGoods As New Collection
    ''' <summary>
    ''' One ChannelSet per island and good pair (2000 after GenerateWorld), holding the amount of
    ''' that good sold at that island and whether the good has already been announced there.
    ''' </summary>
    Private salesRecords As New Collection '円盤石
    ''' <summary>
    ''' Disk-stone entries (Mark) added without keys, 29 per cave after GenerateWorld, found by cave
    ''' id and effect id.
    ''' </summary>
    Private diskStones As New Collection
    ''' <summary>
    ''' Item-search requests (SevenSlotState) keyed "ID" &amp; RequestId; ReassignCaveItems fetches
    ''' them by that key.
    ''' </summary>
    Private caveItems As New Collection
    ''' <summary>
    ''' Monster-hunt requests (SixSlotState), five levels per island.
    ''' </summary>
    Private monsterHuntRequests As New Collection
    ''' <summary>
    ''' Pirate-hunt requests (SixSlotStore), five levels per island.
    ''' </summary>
    Private pirateHuntRequests As New Collection

    ''' <summary>
    ''' True only when GameData.Text.EndingFlag is False, every island has Friendship of at least
    ''' 100 and every trade good has a producing island; a set EndingFlag gives False at once. With
    ''' no islands loaded the friendship test passes and only the goods test decides.
    ''' </summary>
    Public Function IsEndingConditionMet() As Boolean
        Dim result As Boolean = True

        If GameData.Text.EndingFlag = False Then
            For Each island As StatBlock2 In islands
                With island
                    If .Friendship < 100 Then result = False : Exit For
                End With
            Next
        Else
            result = False
        End If

        ' The goods scan runs only when the islands passed, and it stops at the first undeveloped
        ' good.
        If result = True Then
            For Each good As DeviceState In specialtyGoods
                With good
                    If .IslandId = 0 Then result = False : Exit For
                End With
            Next
        End If

        Return result
    End Function

    'プレイヤーパートの初期化------------------------------------------------------------------------
    Private Function IsNewGoodAnnounced(ByVal islandId As Integer, ByVal goodId As Integer) As Boolean
        ' Reads the Announced flag of the sales record for this island and good; False when no
        ' record matches.
        Dim result As Boolean = False
        For Each salesRecord As ChannelSet In salesRecords
            If salesRecord.IslandId = islandId AndAlso salesRecord.GoodId = goodId Then result = salesRecord.Announced : Exit For
        Next
        Return result
    End Function

    ''' <summary>
    ''' Lists undeveloped goods that this island has just become able to produce and that it has not
    ''' been shown before, as rows of name, base price and base output. The island is fetched by key
    ''' first, so an id that is not in the collection throws before anything else, and an island
    ''' with five or more specialties gets an empty collection.
    ''' </summary>
    Public Function GetNewlyProducibleGoods(ByVal islandId As Integer) As Collection
        Dim result As New Collection, island As StatBlock2 = DirectCast(islands("ID" & islandId), StatBlock2), threshold As Integer
        If CountSpecialties(islandId) >= 5 Then Return result

        ' Only unassigned goods (IslandId 0) are candidates, and goods already announced for this
        ' island are skipped, so each one is reported once per island.
        For Each good As DeviceState In specialtyGoods
            If good.IslandId = 0 Then
                If IsNewGoodAnnounced(islandId, good.GoodId) = True Then Continue For

                Dim item As ItemRecord2 = GameData.Index.GetTradeGood(good.GoodId), category As TextRecord = GameData.Index.GetTradeGoodCategory(item.Category), basePrice As Integer = GetDevelopmentCost(good.GoodId), available As Boolean = False
                ' A good with no prerequisites is available at once; otherwise both prerequisites
                ' must be met, each either by this island producing it or by this island's
                ' AmountSold of it reaching the difficulty threshold.
                If item.FirstPrerequisiteId = 0 AndAlso item.SecondPrerequisiteId = 0 Then
                    available = True
                Else
                    ' The sales threshold grows with GameData.Text.PlayType, from 1 unit at type 0
                    ' to 2500 at type 4; at PlayType 2, for example, an island that has sold 400
                    ' of a prerequisite counts it as met.
                    Select Case GameData.Text.PlayType
                        Case 0 : threshold = 1
                        Case 1 : threshold = 100
                        Case 2 : threshold = 400
                        Case 3 : threshold = 1000
                        Case 4 : threshold = 2500
                    End Select
                    Dim hasFirst, hasSecond As Boolean
                    ' Production is checked first; the sales-record scans below run only for a
                    ' prerequisite that this island does not already produce.
                    hasFirst = ProducesGood(islandId, item.FirstPrerequisiteId) : hasSecond = ProducesGood(islandId, item.SecondPrerequisiteId)
                    If hasFirst = False Then
                        For Each salesRecord As ChannelSet In salesRecords
                            With salesRecord
                                If .IslandId = islandId AndAlso .GoodId = item.FirstPrerequisiteId Then
                                    ' The scan stops at the first matching record whether or not
                                    ' the threshold is reached, because each island and good pair
                                    ' has a single record.
                                    If .AmountSold >= threshold Then hasFirst = True
                                    Exit For
                                End If
                            End With
                        Next
                    End If
                    If hasSecond = False Then
                        For Each salesRecord As ChannelSet In salesRecords
                            With salesRecord
                                If .IslandId = islandId AndAlso .GoodId = item.SecondPrerequisiteId Then
                                    If .AmountSold >= threshold Then hasSecond = True
                                    Exit For
                                End If
                            End With
                        Next
                    End If

                    If hasFirst = True AndAlso hasSecond = True Then available = True
                End If

                ' Even with its prerequisites met, a good needs the island's technology for its
                ' category to be at least its RequiredTechLevel, so a category 3 good needing
                ' level 12 is dropped on an island with MineralTechnology 10. Categories outside
                ' 1–5 are not checked and stay available.
                If available = True Then
                    Select Case item.Category
                        Case 1 : If item.RequiredTechLevel > island.FloraFaunaTechnology Then available = False
                        Case 2 : If item.RequiredTechLevel > island.FoodProcessingTechnology Then available = False
                        Case 3 : If item.RequiredTechLevel > island.MineralTechnology Then available = False
                        Case 4 : If item.RequiredTechLevel > island.JewelryTechnology Then available = False
                        Case 5 : If item.RequiredTechLevel > island.MetalworkingTechnology Then available = False
                    End Select
                End If

                If available = True Then 'リストに表示
                    ' The row is filled at cells 0 to 2: name, base price and base output.
                    Dim listRow As New Row(2)
                    listRow.SetCell(0, item.Name) '名前
                    listRow.SetCell(1, item.BasePrice)
                    listRow.SetCell(2, good.BaseOutput)

                    result.Add(listRow)

                    ' Marking the record Announced is a side effect of building the list, so a
                    ' second call for the same island leaves these goods out.
                    For Each salesRecord As ChannelSet In salesRecords
                        If salesRecord.IslandId = islandId AndAlso salesRecord.GoodId = good.GoodId Then salesRecord.Announced = True : Exit For
                    Next
                End If

            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Builds one row per developed good across all islands, in collection order: name, producing
    ''' island name, current production, investment count, base price, stock, category text,
    ''' required tech level and good id.
    ''' </summary>
    Public Function GetSpecialtyListRows() As ArrayList
        Dim result As New ArrayList, listRow As Row
        For Each good As DeviceState In specialtyGoods
            With good
                If .IslandId > 0 Then
                    Dim item As ItemRecord2 = GameData.Index.GetTradeGood(.GoodId), category As TextRecord = GameData.Index.GetTradeGoodCategory(item.Category)
                    listRow = New Row(8)
                    listRow.SetCell(0, item.Name) : If .IslandId > 0 Then listRow.SetCell(1, GetIslandName(.IslandId)) Else listRow.SetCell(1, "")
                    ' Cell 2 holds the production after investments, computed by
                    ' ComputeProduction, not the raw base output.
                    listRow.SetCell(2, ComputeProduction(.BaseOutput, .InvestmentCount)) : listRow.SetCell(3, .InvestmentCount) : listRow.SetCell(4, item.BasePrice) : listRow.SetCell(5, .Stock) : listRow.SetCell(6, category.Text)
                    listRow.SetCell(7, item.RequiredTechLevel) : listRow.SetCell(8, .GoodId)
                    result.Add(listRow)
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' One row per island: its name from GameData.Index, friendship, warehouse capacity for its
    ''' port level, the five technology levels and its id.
    ''' </summary>
    Public Function GetIslandListRows() As ArrayList
        Dim result As New ArrayList, listRow As Row
        For Each island As StatBlock2 In islands
            With island
                Dim record As ExtendedRecord = GameData.Index.GetIsland(.IslandId)
                listRow = New Row(8)
                listRow.SetCell(0, record.Name) : listRow.SetCell(1, .Friendship) : listRow.SetCell(2, GetWarehouseCapacity(.PortLevel))
                listRow.SetCell(3, .FloraFaunaTechnology) : listRow.SetCell(4, .FoodProcessingTechnology) : listRow.SetCell(5, .MineralTechnology) : listRow.SetCell(6, .JewelryTechnology) : listRow.SetCell(7, .MetalworkingTechnology)
                listRow.SetCell(8, .IslandId)
                result.Add(listRow)
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the item of the first item-search request placed in this cave, or 0 when no request
    ''' uses the cave.
    ''' </summary>
    Public Function GetItemIdInCave(ByVal caveId As Integer) As Integer
        Dim result As Integer = 0
        For Each caveItem As SevenSlotState In caveItems
            With caveItem
                If caveId = .CaveId Then result = .ItemId : Exit For
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Item of the request with this RequestId; 0 when no request matches.
    ''' </summary>
    Public Function GetItemSearchItemId(ByVal requestId As Integer) As Integer
        Dim result As Integer = 0
        For Each caveItem As SevenSlotState In caveItems
            With caveItem
                If .RequestId = requestId Then result = .ItemId : Exit For
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Island of the item-search request with this RequestId; 0 when no request matches.
    ''' </summary>
    Public Function GetItemSearchIslandId(ByVal requestId As Integer) As Integer
        Dim result As Integer = 0
        For Each caveItem As SevenSlotState In caveItems
            With caveItem
                If .RequestId = requestId Then result = .IslandId : Exit For
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Finds the monster hunt for this island and level, writes its RequestId into requestId and
    ''' returns the monster's name from GameData.Index; when none matches it returns an empty string
    ''' and leaves requestId as the caller passed it.
    ''' </summary>
    Public Function GetMonsterHuntTarget(ByVal islandId As Integer, ByVal level As Integer, ByRef requestId As Integer) As String
        Dim result As String = ""
        For Each monsterHunt As SixSlotState In monsterHuntRequests
            With monsterHunt
                If .IslandId = islandId AndAlso .Level = level Then
                    requestId = .RequestId : Dim monster As RecordLine = GameData.Index.GetSeaMonster(.MonsterId) : result = monster.Name : Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Same search over pirate hunts, returning the name of the pirate ship given by FleetId.
    ''' </summary>
    Public Function GetPirateHuntTarget(ByVal islandId As Integer, ByVal level As Integer, ByRef requestId As Integer) As String
        Dim result As String = ""
        For Each pirateHunt As SixSlotStore In pirateHuntRequests
            With pirateHunt
                If .IslandId = islandId AndAlso .Level = level Then
                    requestId = .RequestId : Dim fleet As ElevenFieldRecord = GameData.Index.GetPirateShip(.FleetId) : result = fleet.Name : Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Also returns the item id through itemId. The text names the island of the cave's RegionId,
    ''' which can differ from the request's IslandId, then the cave name, and on a second line the
    ''' item name.
    ''' </summary>
    Public Function GetItemSearchTarget(ByVal islandId As Integer, ByVal level As Integer, ByRef requestId As Integer, ByRef itemId As Integer) As String
        Dim result As String = ""
        For Each caveItem As SevenSlotState In caveItems
            With caveItem
                If .IslandId = islandId AndAlso .Level = level Then
                    requestId = .RequestId : Dim item As ShipRecord = GameData.Index.GetItem(.ItemId), caveDef As CaveDefinition = GameData.Index.GetCave(.CaveId), island As ExtendedRecord = GameData.Index.GetIsland(caveDef.RegionId) : itemId = .ItemId
                    result = island.Name & "の" & caveDef.Name & "にあるという" & vbCrLf & item.Name
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Marks the first hunt with this RequestId as accepted; an unknown id changes nothing.
    ''' GetMonsterHuntLevel reads this flag back.
    ''' </summary>
    Public Sub AcceptMonsterHunt(ByVal requestId As Integer)
        For Each monsterHunt As SixSlotState In monsterHuntRequests
            With monsterHunt
                If .RequestId = requestId Then .Accepted = True : Exit For
            End With
        Next
    End Sub

    ''' <summary>
    ''' Same as AcceptMonsterHunt, on the pirate hunts.
    ''' </summary>
    Public Sub AcceptPirateHunt(ByVal requestId As Integer)
        For Each pirateHunt As SixSlotStore In pirateHuntRequests
            With pirateHunt
                If .RequestId = requestId Then .Accepted = True : Exit For
            End With
        Next
    End Sub

    ''' <summary>
    ''' Same as AcceptMonsterHunt, on the item searches; GetItemSearchLevel reads the flag.
    ''' </summary>
    Public Sub AcceptItemSearch(ByVal requestId As Integer)
        For Each caveItem As SevenSlotState In caveItems
            With caveItem
                If .RequestId = requestId Then .Accepted = True : Exit For
            End With
        Next
    End Sub

    ''' <summary>
    ''' Island of a monster hunt by request id; 0 when the id is unknown.
    ''' </summary>
    Public Function GetMonsterHuntIslandId(ByVal requestId As Integer) As Integer
        Dim result As Integer = 0
        For Each monsterHunt As SixSlotState In monsterHuntRequests
            With monsterHunt
                If .RequestId = requestId Then result = .IslandId : Exit For
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Island of a pirate hunt by request id; 0 when the id is unknown.
    ''' </summary>
    Public Function GetPirateHuntIslandId(ByVal requestId As Integer) As Integer
        Dim result As Integer = 0
        For Each pirateHunt As SixSlotStore In pirateHuntRequests
            With pirateHunt
                If .RequestId = requestId Then result = .IslandId : Exit For
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Sets Completed, which makes GetMonsterHuntLevel move on to the next level for that island.
    ''' </summary>
    Public Sub CompleteMonsterHunt(ByVal requestId As Integer)
        For Each monsterHunt As SixSlotState In monsterHuntRequests
            With monsterHunt
                If .RequestId = requestId Then .Completed = True : Exit For
            End With
        Next
    End Sub

    ''' <summary>
    ''' Sets Completed, which makes GetPirateHuntLevel move on to the next level.
    ''' </summary>
    Public Sub CompletePirateHunt(ByVal requestId As Integer)
        For Each pirateHunt As SixSlotStore In pirateHuntRequests
            With pirateHunt
                If .RequestId = requestId Then .Completed = True : Exit For
            End With
        Next
    End Sub

    ''' <summary>
    ''' Sets Completed, which makes GetItemSearchLevel move on to the next level.
    ''' </summary>
    Public Sub CompleteItemSearch(ByVal requestId As Integer)
        For Each caveItem As SevenSlotState In caveItems
            With caveItem
                If .RequestId = requestId Then .Completed = True : Exit For
            End With
        Next
    End Sub

    ''' <summary>
    ''' Monster id of a hunt by request id; 0 when the id is unknown.
    ''' </summary>
    Public Function GetMonsterHuntMonsterId(ByVal requestId As Integer) As Integer
        Dim result As Integer = 0
        For Each monsterHunt As SixSlotState In monsterHuntRequests
            With monsterHunt
                If .RequestId = requestId Then result = .MonsterId : Exit For
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Fleet id of a pirate hunt by request id; 0 when the id is unknown.
    ''' </summary>
    Public Function GetPirateHuntFleetId(ByVal requestId As Integer) As Integer
        Dim result As Integer = 0
        For Each pirateHunt As SixSlotStore In pirateHuntRequests
            With pirateHunt
                If .RequestId = requestId Then result = .FleetId : Exit For
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the lowest level from 1 to 5 whose hunt for this island is not completed, and
    ''' reports through accepted whether that hunt has been accepted; with levels 1 and 2 completed
    ''' and level 3 accepted the result is 3 with accepted True. A level with no matching hunt
    ''' counts as not completed and is returned with accepted left as passed in. When all five are
    ''' completed the result is 0 and accepted is not written.
    ''' </summary>
    Public Function GetMonsterHuntLevel(ByVal islandId As Integer, ByRef accepted As Boolean) As Integer
        Dim result As Integer = 0, completed As Boolean, level As Integer = 1
        Do
            completed = False
            For Each monsterHunt As SixSlotState In monsterHuntRequests
                With monsterHunt
                    If .IslandId = islandId AndAlso .Level = level Then
                        If .Completed = False Then
                            If .Accepted = True Then
                                accepted = True : Exit For
                            Else
                                accepted = False : Exit For
                            End If
                        Else
                            completed = True : Exit For
                        End If
                    End If
                End With
            Next
            ' Any level not shown to be completed ends the search.
            If completed = False Then
                result = level : Exit Do
            End If
            level += 1
        Loop Until level > 5
        Return result
    End Function

    ''' <summary>
    ''' Same walk as GetMonsterHuntLevel over the pirate hunts, levels 1 to 5.
    ''' </summary>
    Public Function GetPirateHuntLevel(ByVal islandId As Integer, ByRef accepted As Boolean) As Integer
        Dim result As Integer = 0, completed As Boolean, level As Integer = 1
        Do
            completed = False
            For Each pirateHunt As SixSlotStore In pirateHuntRequests
                With pirateHunt
                    If .IslandId = islandId AndAlso .Level = level Then
                        If .Completed = False Then
                            If .Accepted = True Then
                                accepted = True : Exit For
                            Else
                                accepted = False : Exit For
                            End If
                        Else
                            completed = True : Exit For
                        End If
                    End If
                End With
            Next
            If completed = False Then
                result = level : Exit Do
            End If
            level += 1
        Loop Until level > 5
        Return result
    End Function

    ''' <summary>
    ''' Starts at level 2, because GenerateWorld gives rank-1 item searches no island, so no
    ''' island's ladder includes them; the result is 2 to 5, or 0 when levels 2 to 5 are all
    ''' completed.
    ''' </summary>
    Public Function GetItemSearchLevel(ByVal islandId As Integer, ByRef accepted As Boolean) As Integer
        Dim result As Integer = 0, completed As Boolean, level As Integer = 2
        Do
            completed = False
            For Each caveItem As SevenSlotState In caveItems
                With caveItem
                    If .IslandId = islandId AndAlso .Level = level Then
                        If .Completed = False Then
                            If .Accepted = True Then
                                accepted = True : Exit For
                            Else
                                accepted = False : Exit For
                            End If
                        Else
                            completed = True : Exit For
                        End If
                    End If
                End With
            Next
            If completed = False Then
                result = level : Exit Do
            End If
            level += 1
        Loop Until level > 5
        Return result
    End Function
    '------------------------------------------------------------------------------------------------

    'プレイヤーパートの処理--------------------------------------------------------------------------------------------------------
    Public Function GetCommerceInvestmentCost(ByVal goodId As Integer) As Integer
        ' The cost of the next commerce investment grows with the square of the investment number:
        ' BasePrice × (InvestmentCount + 1)² × 5000. A good with base price 10 and one investment
        ' made costs 10 × 4 × 5000 = 200000. Returns 0 for an unknown good id.
        Dim result As Integer = 0
        For Each good As DeviceState In specialtyGoods
            With good
                If .GoodId = goodId Then
                    Dim item As ItemRecord2 = GameData.Index.GetTradeGood(.GoodId)
                    result = item.BasePrice * (.InvestmentCount + 1) ^ 2 * 5000
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Friendship the island needs before developing another specialty, by how many it already has:
    ''' 1 gives 4, 2 gives 15, 3 gives 33 and 4 gives 68, while zero specialties and five or more
    ''' both give 0.
    ''' </summary>
    Public Function GetRequiredFriendship(ByVal islandId As Integer) As Integer
        Dim result As Integer
        Select Case CountSpecialties(islandId)
            Case 1 : result = 4
            Case 2 : result = 15
            Case 3 : result = 33
            Case 4 : result = 68
            Case Else : result = 0
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Cost to develop a good is its BasePrice times 2500, so a base price of 40 costs 100000; 0
    ''' for an unknown id.
    ''' </summary>
    Public Function GetDevelopmentCost(ByVal goodId As Integer) As Integer
        Dim result As Integer = 0
        For Each good As DeviceState In specialtyGoods
            With good
                If .GoodId = goodId Then
                    Dim item As ItemRecord2 = GameData.Index.GetTradeGood(.GoodId)
                    result = item.BasePrice * 2500
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' True when the island's technology for the good's category reaches the good's
    ''' RequiredTechLevel; False for an unknown island or a category outside 1–5.
    ''' </summary>
    Public Function MeetsTechnologyRequirement(ByVal islandId As Integer, ByVal goodId As Integer) As Boolean
        Dim result As Boolean = False
        For Each island As StatBlock2 In islands
            With island
                If .IslandId = islandId Then
                    Dim item As ItemRecord2 = GameData.Index.GetTradeGood(goodId)
                    Select Case item.Category
                        Case 1 : If item.RequiredTechLevel <= .FloraFaunaTechnology Then result = True
                        Case 2 : If item.RequiredTechLevel <= .FoodProcessingTechnology Then result = True
                        Case 3 : If item.RequiredTechLevel <= .MineralTechnology Then result = True
                        Case 4 : If item.RequiredTechLevel <= .JewelryTechnology Then result = True
                        Case 5 : If item.RequiredTechLevel <= .MetalworkingTechnology Then result = True
                    End Select
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Counts the goods assigned to the island; passing 0 counts the undeveloped goods.
    ''' </summary>
    Public Function CountSpecialties(ByVal islandId As Integer) As Integer
        Dim result As Integer = 0
        For Each good As DeviceState In specialtyGoods
            With good
                If .IslandId = islandId Then result += 1
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' True when this island is the producer of this good.
    ''' </summary>
    Public Function ProducesGood(ByVal islandId As Integer, ByVal goodId As Integer) As Boolean
        Dim result As Boolean = False
        For Each good As DeviceState In specialtyGoods
            With good
                If .IslandId = islandId AndAlso .GoodId = goodId Then result = True : Exit For
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' True when the island has the friendship GetRequiredFriendship asks for and at least one
    ''' undeveloped good passes the same prerequisite and technology tests as
    ''' GetNewlyProducibleGoods. Unlike that method it ignores Announced flags and does not check
    ''' the five-specialty count, and it returns at the first eligible good.
    ''' </summary>
    Public Function CanDevelopSpecialty(ByVal islandId As Integer) As Boolean
        Dim result As Boolean = False, threshold As Integer
        Dim requiredFriendship As Integer = GetRequiredFriendship(islandId)
        ' The keyed lookup throws for an island id that is not in the collection.
        Dim island As StatBlock2 = DirectCast(islands("ID" & islandId), StatBlock2)
        If island.Friendship < requiredFriendship Then Return False

        For Each good As DeviceState In specialtyGoods
            If good.IslandId = 0 Then
                Dim item As ItemRecord2 = GameData.Index.GetTradeGood(good.GoodId), category As TextRecord = GameData.Index.GetTradeGoodCategory(item.Category), basePrice As Integer = GetDevelopmentCost(good.GoodId), available As Boolean = False
                If item.FirstPrerequisiteId = 0 AndAlso item.SecondPrerequisiteId = 0 Then
                    available = True
                Else
                    ' Same difficulty thresholds as GetNewlyProducibleGoods and
                    ' GetSpecialtyCandidateRows; the three tables must change together to keep the
                    ' methods in agreement.
                    Select Case GameData.Text.PlayType
                        Case 0 : threshold = 1
                        Case 1 : threshold = 100
                        Case 2 : threshold = 400
                        Case 3 : threshold = 1000
                        Case 4 : threshold = 2500
                    End Select
                    Dim hasFirst, hasSecond As Boolean
                    hasFirst = ProducesGood(islandId, item.FirstPrerequisiteId) : hasSecond = ProducesGood(islandId, item.SecondPrerequisiteId)
                    If hasFirst = False Then
                        For Each salesRecord As ChannelSet In salesRecords
                            With salesRecord
                                If .IslandId = islandId AndAlso .GoodId = item.FirstPrerequisiteId Then
                                    If .AmountSold >= threshold Then hasFirst = True
                                    Exit For
                                End If
                            End With
                        Next
                    End If
                    If hasSecond = False Then
                        For Each salesRecord As ChannelSet In salesRecords
                            With salesRecord
                                If .IslandId = islandId AndAlso .GoodId = item.SecondPrerequisiteId Then
                                    If .AmountSold >= threshold Then hasSecond = True
                                    Exit For
                                End If
                            End With
                        Next
                    End If

                    If hasFirst = True AndAlso hasSecond = True Then available = True
                End If

                If available = True Then
                    Select Case item.Category
                        Case 1 : If item.RequiredTechLevel > island.FloraFaunaTechnology Then available = False
                        Case 2 : If item.RequiredTechLevel > island.FoodProcessingTechnology Then available = False
                        Case 3 : If item.RequiredTechLevel > island.MineralTechnology Then available = False
                        Case 4 : If item.RequiredTechLevel > island.JewelryTechnology Then available = False
                        Case 5 : If item.RequiredTechLevel > island.MetalworkingTechnology Then available = False
                    End Select
                End If

                If available = True Then
                    result = True : Exit For
                End If

            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Lists every undeveloped good the island could develop now, using the same tests again but
    ''' without marking anything announced. Cells hold 0 as a leading value, then name, category
    ''' text, required tech level, base price, base output, development cost and good id.
    ''' </summary>
    Public Function GetSpecialtyCandidateRows(ByVal islandId As Integer) As ArrayList
        Dim result As New ArrayList, island As StatBlock2 = DirectCast(islands("ID" & islandId), StatBlock2), threshold As Integer
        For Each good As DeviceState In specialtyGoods
            If good.IslandId = 0 Then
                ' Here basePrice holds the result of GetDevelopmentCost, the BasePrice × 2500
                ' figure shown in cell 6.
                Dim item As ItemRecord2 = GameData.Index.GetTradeGood(good.GoodId), category As TextRecord = GameData.Index.GetTradeGoodCategory(item.Category), basePrice As Integer = GetDevelopmentCost(good.GoodId), available As Boolean = False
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
                    hasFirst = ProducesGood(islandId, item.FirstPrerequisiteId) : hasSecond = ProducesGood(islandId, item.SecondPrerequisiteId)
                    If hasFirst = False Then
                        For Each salesRecord As ChannelSet In salesRecords
                            With salesRecord
                                If .IslandId = islandId AndAlso .GoodId = item.FirstPrerequisiteId Then
                                    If .AmountSold >= threshold Then hasFirst = True
                                    Exit For
                                End If
                            End With
                        Next
                    End If
                    If hasSecond = False Then
                        For Each salesRecord As ChannelSet In salesRecords
                            With salesRecord
                                If .IslandId = islandId AndAlso .GoodId = item.SecondPrerequisiteId Then
                                    If .AmountSold >= threshold Then hasSecond = True
                                    Exit For
                                End If
                            End With
                        Next
                    End If

                    If hasFirst = True AndAlso hasSecond = True Then available = True
                End If

                If available = True Then
                    Select Case item.Category
                        Case 1 : If item.RequiredTechLevel > island.FloraFaunaTechnology Then available = False
                        Case 2 : If item.RequiredTechLevel > island.FoodProcessingTechnology Then available = False
                        Case 3 : If item.RequiredTechLevel > island.MineralTechnology Then available = False
                        Case 4 : If item.RequiredTechLevel > island.JewelryTechnology Then available = False
                        Case 5 : If item.RequiredTechLevel > island.MetalworkingTechnology Then available = False
                    End Select
                End If

                If available = True Then 'リストに表示
                    Dim listRow As New Row(7)
                    listRow.SetCell(0, 0) : listRow.SetCell(1, item.Name) : listRow.SetCell(2, category.Text) : listRow.SetCell(3, item.RequiredTechLevel) : listRow.SetCell(4, item.BasePrice) : listRow.SetCell(5, good.BaseOutput) : listRow.SetCell(6, basePrice)
                    If basePrice > GameData.Text.Money Then listRow.SetColor(6, "ff0000") '金額が超えれば赤い文字を表示する
                    listRow.SetCell(7, good.GoodId)

                    result.Add(listRow)
                End If
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Rows for the island's goods that can still take a commerce investment; the InvestmentCount
    ''' below 4 test allows at most four investments per good. Cells give the number of the
    ''' investment about to be made, the production now and after it, stock and cost, with cost
    ''' coloured red when it exceeds GameData.Text.Money; base output 10 with one investment shows
    ''' 16 now and 22 after.
    ''' </summary>
    Public Function GetCommerceInvestmentRows(ByVal islandId As Integer) As ArrayList
        Dim result As New ArrayList, listRow As Row, cost As Integer, item As ItemRecord2
        For Each good As DeviceState In specialtyGoods
            With good
                If .IslandId = islandId AndAlso .InvestmentCount < 4 Then
                    item = GameData.Index.GetTradeGood(.GoodId) : cost = GetCommerceInvestmentCost(.GoodId)
                    listRow = New Row(8)
                    listRow.SetCell(0, 0) : listRow.SetCell(1, item.Name) : listRow.SetCell(2, item.BasePrice) : listRow.SetCell(3, .InvestmentCount + 1) : listRow.SetCell(4, ComputeProduction(.BaseOutput, .InvestmentCount)) : listRow.SetCell(5, ComputeProduction(.BaseOutput, .InvestmentCount + 1))
                    listRow.SetCell(6, .Stock) : listRow.SetCell(7, cost)
                    If cost > GameData.Text.Money Then listRow.SetColor(7, "ff0000")
                    listRow.SetCell(8, .GoodId)
                    result.Add(listRow)
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Stock of a good by id; 0 when the id is unknown.
    ''' </summary>
    Public Function GetStock(ByVal goodId As Integer) As Integer
        Dim result As Integer = 0
        For Each good As DeviceState In specialtyGoods
            With good
                If .GoodId = goodId Then result = .Stock : Exit For
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Rows of good id, stock and base price for each good the island produces.
    ''' </summary>
    Public Function GetIslandGoodRows(ByVal islandId As Integer) As ArrayList
        Dim result As New ArrayList, listRow As Row, item As ItemRecord2
        For Each good As DeviceState In specialtyGoods
            With good
                If .IslandId = islandId Then
                    item = GameData.Index.GetTradeGood(.GoodId) : listRow = New Row(2)
                    listRow.SetCell(0, .GoodId) : listRow.SetCell(1, .Stock) : listRow.SetCell(2, item.BasePrice)
                    result.Add(listRow)
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Producing island of a good; 0 means undeveloped or an unknown id.
    ''' </summary>
    Public Function GetProducingIsland(ByVal goodId As Integer) As Integer
        Dim result As Integer = 0
        For Each good As DeviceState In specialtyGoods
            With good
                If .GoodId = goodId Then result = .IslandId : Exit For
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Adds amount to Friendship with no upper bound; a negative amount lowers it.
    ''' </summary>
    Public Sub AddFriendship(ByVal islandId As Integer, ByVal amount As Integer)
        For Each island As StatBlock2 In islands
            With island
                If .IslandId = islandId Then .Friendship += amount : Exit For
            End With
        Next
    End Sub

    ''' <summary>
    ''' Hands the removal to the good's own RemoveStock with no warehouse check.
    ''' </summary>
    Public Sub RemoveStock(ByVal goodId As Integer, ByVal amount As Integer)
        For Each good As DeviceState In specialtyGoods
            With good
                If .GoodId = goodId Then .RemoveStock(amount) : Exit For
            End With
        Next
    End Sub

    ''' <summary>
    ''' Adds stock up to the producing island's warehouse capacity by cutting amount to capacity
    ''' minus current stock; at port level 0 (capacity 50) with 40 in stock, adding 30 adds only 10.
    ''' For an island id that is not a key, such as 0, GetIslandWarehouseCapacity supplies 100.
    ''' </summary>
    Public Sub AddStock(ByVal goodId As Integer, ByVal amount As Integer)
        Dim capacity As Integer
        For Each good As DeviceState In specialtyGoods
            With good
                If .GoodId = goodId Then
                    capacity = CInt(GetIslandWarehouseCapacity(.IslandId))
                    If capacity < .Stock + amount Then amount = capacity - .Stock
                    .AddStock(amount) : Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Counts one more commerce investment for the good; GetCommerceInvestmentRows stops offering
    ''' the good after four.
    ''' </summary>
    Public Sub InvestCommerce(ByVal goodId As Integer)
        For Each good As DeviceState In specialtyGoods
            With good
                If .GoodId = goodId Then .IncrementInvestmentCount() : Exit For
            End With
        Next
    End Sub

    ''' <summary>
    ''' Keyed lookup that throws for an id not in the collection.
    ''' </summary>
    Public Function GetIsland(ByVal islandId As Integer) As StatBlock2
        Return DirectCast(islands("ID" & islandId), StatBlock2)
    End Function

    ''' <summary>
    ''' Assigns the producing island and clears Flag; GenerateWorld also uses it to hand out
    ''' starting goods, and passing 0 returns a good to the undeveloped pool.
    ''' </summary>
    Public Sub SetProducingIsland(ByVal goodId As Integer, ByVal islandId As Integer) 'キャラをパーティに定める
        For Each good As DeviceState In specialtyGoods
            With good
                If .GoodId = goodId Then .IslandId = islandId : .Flag = False : Exit For
            End With
        Next
    End Sub

    ''' <summary>
    ''' Rows for goods this island has sold at least once: name, producing island name, amount,
    ''' current sale price at this island, category text and good id.
    ''' </summary>
    Public Function GetTradeLogRows(ByVal islandId As Integer) As ArrayList
        Dim result As New ArrayList, category As TextRecord, listRow As Row, item As ItemRecord2
        For Each salesRecord As ChannelSet In salesRecords
            With salesRecord
                If .IslandId = islandId AndAlso .AmountSold > 0 Then
                    item = GameData.Index.GetTradeGood(.GoodId) : category = GameData.Index.GetTradeGoodCategory(item.Category) : listRow = New Row(5)
                    listRow.SetCell(0, GetGoodName(.GoodId)) : listRow.SetCell(1, GetIslandName(GetProducingIsland(.GoodId))) : listRow.SetCell(2, .AmountSold) : listRow.SetCell(3, GetSalePrice(.GoodId, islandId)) : listRow.SetCell(4, category.Text) : listRow.SetCell(5, .GoodId)
                    result.Add(listRow)
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' Adds to the island's tally for the good, which the prerequisite tests compare with the
    ''' PlayType threshold.
    ''' </summary>
    Public Sub AddSoldAmount(ByVal islandId As Integer, ByVal goodId As Integer, ByVal amount As Integer)
        For Each salesRecord As ChannelSet In salesRecords
            With salesRecord
                If .IslandId = islandId AndAlso .GoodId = goodId Then .AmountSold += amount : Exit For
            End With
        Next
    End Sub

    ''' <summary>
    ''' Falls back to an empty string if the GameData.Index lookup or the Name read throws.
    ''' </summary>
    Public Function GetGoodName(ByVal goodId As Integer) As String
        Dim result As String
        Try
            Dim item As ItemRecord2 = GameData.Index.GetTradeGood(goodId)
            result = item.Name
        Catch ex As Exception
            result = ""
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Each investment adds 60% of the base output, truncated toward zero: base 10 with two
    ''' investments gives 10 × 2.2 = 22, and base 7 with one gives 11.2, cut to 11.
    ''' </summary>
    Public Function ComputeProduction(ByVal baseOutput As Integer, ByVal investmentCount As Integer) As Integer
        Dim result As Integer = CInt(Fix(baseOutput * (1 + investmentCount * 0.6)))

        Return result
    End Function

    ''' <summary>
    ''' Price of a good sold at islandId, from the map distance between that island and the good's
    ''' producing island: factor = distance / 350 × (1 + distance² / 10000000), scaled by PlayType
    ''' and applied to BasePrice with truncation. For dx 300 and dy 400 the distance is 500, squared
    ''' 250000, spread 2.5 and factor 1.4643; at PlayType 0 that becomes 4.3929, so base price 100
    ''' sells for 439. A good sold at its own island gets 0, and an unknown good id gives 0.
    ''' </summary>
    Public Function GetSalePrice(ByVal goodId As Integer, ByVal islandId As Integer) As Integer
        Dim result As Integer = 0, distance As Long, targetIsland As ExtendedRecord = GameData.Index.GetIsland(islandId)
        For Each good As DeviceState In specialtyGoods
            With good
                If .GoodId = goodId Then
                    Dim producerIsland As ExtendedRecord = GameData.Index.GetIsland(.IslandId)
                    Dim dx As Long = Math.Abs(targetIsland.MapX - producerIsland.MapX), dy As Long = Math.Abs(targetIsland.MapY - producerIsland.MapY)
                    ' Assigning the Double square root to a Long rounds it to a whole number
                    ' before it is squared again.
                    distance = System.Math.Sqrt(System.Math.Pow(dx, 2) + System.Math.Pow(dy, 2))
                    Dim squared As Long = System.Math.Pow(distance, 2), spread As Double = squared / 100000, factor As Double = distance / 350 * (1 + spread / 100)
                    Dim item As ItemRecord2 = GameData.Index.GetTradeGood(.GoodId)
                    ' Lower PlayType values multiply the price more: 3 at type 0, falling to 0.9
                    ' for type 4 and above.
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

    ''' <summary>
    ''' Port level of the island; 0 when the id is unknown.
    ''' </summary>
    Public Function GetPortLevel(ByVal islandId As Integer) As Integer
        Dim result As Integer = 0
        For Each island As StatBlock2 In islands
            With island
                If .IslandId = islandId Then
                    result = .PortLevel : Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Cost to raise the port from the given level; level 4 and above give 0.
    ''' </summary>
    Public Function GetPortInvestmentCost(ByVal portLevel As Integer) As Integer
        Dim result As Integer
        Select Case portLevel
            Case 0 : result = 50000
            Case 1 : result = 100000
            Case 2 : result = 250000
            Case 3 : result = 500000
            Case Else : result = 0
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Warehouse capacity by port level; level 0 and anything outside 1–4 give 50.
    ''' </summary>
    Public Function GetWarehouseCapacity(ByVal portLevel As Integer) As Integer
        Dim result As Integer
        Select Case portLevel
            Case 1 : result = 100
            Case 2 : result = 200
            Case 3 : result = 350
            Case 4 : result = 500
            Case Else : result = 50
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Donations the island has received so far; 0 when the id is unknown.
    ''' </summary>
    Public Function GetDonationCount(ByVal islandId As Integer) As Integer
        Dim result As Integer = 0
        For Each island As StatBlock2 In islands
            With island
                If .IslandId = islandId Then
                    result = .DonationCount : Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Cost and friendship gain of the next donation, by the number already made, with the gain
    ''' written through friendshipGain; after two donations the next costs 50000 and adds 6. Eight
    ''' or more donations give cost 0 and leave friendshipGain unchanged.
    ''' </summary>
    Public Function GetDonationCost(ByVal donationCount As Integer, ByRef friendshipGain As Integer) As Integer
        Dim result As Integer
        Select Case donationCount
            Case 0 : result = 10000 : friendshipGain = 2
            Case 1 : result = 25000 : friendshipGain = 4
            Case 2 : result = 50000 : friendshipGain = 6
            Case 3 : result = 100000 : friendshipGain = 8
            Case 4 : result = 250000 : friendshipGain = 10
            Case 5 : result = 500000 : friendshipGain = 12
            Case 6 : result = 1000000 : friendshipGain = 14
            Case 7 : result = 2500000 : friendshipGain = 16
            Case Else : result = 0
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Counts the donation and adds the gain the caller passes, so the next GetDonationCost call
    ''' for this island reads the following row of the table.
    ''' </summary>
    Public Sub Donate(ByVal islandId As Integer, ByVal friendshipGain As Integer)
        For Each island As StatBlock2 In islands
            With island
                If .IslandId = islandId Then
                    .DonationCount += 1
                    .Friendship += friendshipGain
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Raises the port one level with no cap; capacity stops rising after level 4 and
    ''' GetPortInvestmentCost returns 0 from there on.
    ''' </summary>
    Public Sub InvestPort(ByVal islandId As Integer)
        For Each island As StatBlock2 In islands
            With island
                If .IslandId = islandId Then .PortLevel += 1 : Exit For
            End With
        Next
    End Sub

    ''' <summary>
    ''' Returns an Object that callers convert with CInt; a missing island key throws inside the Try
    ''' and yields 100 in place of the level-based capacity.
    ''' </summary>
    Public Function GetIslandWarehouseCapacity(ByVal islandId As Integer) As Object
        Dim result As Object
        Try
            Dim island As StatBlock2 = DirectCast(islands("ID" & islandId), StatBlock2)
            result = GetWarehouseCapacity(island.PortLevel)
        Catch ex As Exception
            result = 100
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Cave of the first request for this item; 0 when none matches.
    ''' </summary>
    Public Function GetItemCaveId(ByVal itemId As Integer) As Integer
        Dim result As Integer = 0
        For Each caveItem As SevenSlotState In caveItems
            With caveItem
                If .ItemId = itemId Then
                    result = .CaveId : Exit For
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' Cells 0–5 hold friendship and the five technology levels, cell 6 the warehouse capacity, and
    ''' from cell 7 on the ids of the island's goods in collection order, so five goods fill cells 7
    ''' to 11. An unknown island id leaves the row unfilled.
    ''' </summary>
    Public Function BuildIslandInfoRow(ByVal islandId As Integer) As Row
        Dim result As New Row(11), index As Integer
        For Each island As StatBlock2 In islands
            With island
                If .IslandId = islandId Then
                    result.SetCell(0, .Friendship) : result.SetCell(1, .FloraFaunaTechnology) : result.SetCell(2, .FoodProcessingTechnology) : result.SetCell(3, .MineralTechnology) : result.SetCell(4, .JewelryTechnology) : result.SetCell(5, .MetalworkingTechnology) : result.SetCell(6, GetWarehouseCapacity(.PortLevel))
                    index = 7
                    For Each good As DeviceState In specialtyGoods
                        With good
                            If .IslandId = islandId Then
                                result.SetCell(index, .GoodId) : index += 1
                            End If
                        End With
                    Next
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Three cells per produced good starting at cell 0 (name, production, stock), so five goods
    ''' fill cells 0–14; cells 15–17 then take the three names from
    ''' GameData.CurrentVoyage.GetShipyardShipNames.
    ''' </summary>
    Public Function BuildIslandDetailRow(ByVal islandId As Integer) As Row
        Dim result As New Row(17), index As Integer = 0, shipNames As Row
        For Each good As DeviceState In specialtyGoods
            With good
                If .IslandId = islandId Then
                    result.SetCell(index, GetGoodName(.GoodId)) : result.SetCell(index + 1, ComputeProduction(.BaseOutput, .InvestmentCount)) : result.SetCell(index + 2, .Stock) : index += 3
                End If
            End With
        Next
        index = 15 : shipNames = GameData.CurrentVoyage.GetShipyardShipNames(islandId)
        result.SetCell(index, shipNames.Cell(0)) : result.SetCell(index + 1, shipNames.Cell(1)) : result.SetCell(index + 2, shipNames.Cell(2))
        Return result
    End Function

    ''' <summary>
    ''' Island name from the static GameData.Index record.
    ''' </summary>
    Public Function GetIslandName(ByVal islandId As Integer) As String
        Dim result As String, record As ExtendedRecord = GameData.Index.GetIsland(islandId)
        result = record.Name
        Return result
    End Function

    ''' <summary>
    ''' Days a cave of the given rank takes, 3 per rank; other ranks give 0.
    ''' </summary>
    Public Function GetCaveDays(ByVal rank As Integer) As Integer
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

    ''' <summary>
    ''' Entry cost by cave rank; rank 1 is free and unknown ranks give 0.
    ''' </summary>
    Public Function GetCaveCost(ByVal rank As Integer) As Integer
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

    ''' <summary>
    ''' Lists only the rank-1 caves of this region: 0 as a leading value, name, days, cost, the name
    ''' of the item GameData.Text targets in that cave (or empty), and the cave id.
    ''' </summary>
    Public Function GetCaveRows(ByVal islandId As Integer) As ArrayList
        Dim result As New ArrayList, listRow As Row, requestedItemId As Integer, requestedItem As ShipRecord
        Dim caves As Collection = GameData.Index.GetCaves()

        For Each caveDef As CaveDefinition In caves
            With caveDef
                If .RegionId = islandId AndAlso .Rank = 1 Then
                    listRow = New Row(5)
                    listRow.SetCell(0, 0) : listRow.SetCell(1, .Name) : listRow.SetCell(2, GetCaveDays(.Rank)) : listRow.SetCell(3, GetCaveCost(.Rank))
                    If GameData.Text.HasTargetInArea(.Id) = True Then
                        requestedItemId = GameData.Text.GetTargetItemInArea(.Id)
                        ' The item name is shown only for a positive item id that the player does
                        ' not already hold.
                        If requestedItemId > 0 AndAlso GameData.Player.HasItemEntry(requestedItemId) = False Then
                            requestedItem = GameData.Index.GetItem(requestedItemId) : listRow.SetCell(4, requestedItem.Name)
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

    ''' <summary>
    ''' Empties all seven collections; GenerateWorld and DeserializeState call it first so no old
    ''' entries or keys remain.
    ''' </summary>
    Private Sub ClearAll()
        islands.Clear() : specialtyGoods.Clear() : salesRecords.Clear() : diskStones.Clear()
        caveItems.Clear() : monsterHuntRequests.Clear() : pirateHuntRequests.Clear()
    End Sub

    ''' <summary>
    ''' Writes the seven collections in fixed order (islands, goods, sales, disk stones, item
    ''' searches, monster hunts, pirate hunts) as sections joined by '/'. Within a section each
    ''' entry's Serialize text is followed by ':' and Calc.TrimLastChar is applied to the result.
    ''' DeserializeState splits on the same two characters, so entry text must contain neither.
    ''' </summary>
    Public Function SerializeState() As String 'テキスト化
        Dim parts(6) As String
        For Each island As StatBlock2 In islands
            parts(0) &= island.Serialize & ":"
        Next
        parts(0) = Calc.TrimLastChar(parts(0))
        For Each good As DeviceState In specialtyGoods
            parts(1) &= good.Serialize & ":"
        Next
        parts(1) = Calc.TrimLastChar(parts(1))
        For Each salesRecord As ChannelSet In salesRecords
            parts(2) &= salesRecord.Serialize & ":"
        Next
        parts(2) = Calc.TrimLastChar(parts(2))
        For Each entry As Mark In diskStones
            parts(3) &= entry.Serialize & ":"
        Next
        parts(3) = Calc.TrimLastChar(parts(3))
        For Each caveItem As SevenSlotState In caveItems
            parts(4) &= caveItem.Serialize & ":"
        Next
        parts(4) = Calc.TrimLastChar(parts(4))
        For Each monsterHunt As SixSlotState In monsterHuntRequests
            parts(5) &= monsterHunt.Serialize & ":"
        Next
        parts(5) = Calc.TrimLastChar(parts(5))
        For Each pirateHunt As SixSlotStore In pirateHuntRequests
            parts(6) &= pirateHunt.Serialize & ":"
        Next
        parts(6) = Calc.TrimLastChar(parts(6))
        Return String.Join("/", parts)
    End Function

    ''' <summary>
    ''' Expects the seven sections in SerializeState order, and fewer than seven makes the indexing
    ''' throw. Empty fields are skipped, so an empty section adds nothing.
    ''' </summary>
    Public Sub DeserializeState(ByVal data As String) '機能ごとのデータに分ける
        Dim sections() As String = data.Split("/"c)
        ClearAll()

        Dim fields() As String = sections(0).Split(":"c) 'プレイヤー
        For i As Integer = 0 To fields.Length - 1
            If fields(i) <> "" Then
                Dim island As New StatBlock2("", fields(i))
                ' A duplicate key in the saved data makes Collection.Add throw.
                islands.Add(island, "ID" & island.IslandId)
            End If
        Next

        fields = sections(1).Split(":"c)
        For i As Integer = 0 To fields.Length - 1
            If fields(i) <> "" Then
                Dim good As New DeviceState("", fields(i))
                specialtyGoods.Add(good, "ID" & good.GoodId)
            End If
        Next

        fields = sections(2).Split(":"c)
        For i As Integer = 0 To fields.Length - 1
            If fields(i) <> "" Then
                Dim salesRecord As New ChannelSet("", fields(i))
                salesRecords.Add(salesRecord, "ID" & salesRecord.Id)
            End If
        Next

        fields = sections(3).Split(":"c)
        For i As Integer = 0 To fields.Length - 1
            If fields(i) <> "" Then
                Dim entry As New Mark("", fields(i))
                ' Disk stones get no key, matching GenerateWorld.
                diskStones.Add(entry)
            End If
        Next

        fields = sections(4).Split(":"c)
        For i As Integer = 0 To fields.Length - 1
            If fields(i) <> "" Then
                Dim caveItem As New SevenSlotState("", fields(i))
                caveItems.Add(caveItem, "ID" & caveItem.RequestId)
            End If
        Next

        fields = sections(5).Split(":"c)
        For i As Integer = 0 To fields.Length - 1
            If fields(i) <> "" Then
                Dim monsterHunt As New SixSlotState("", fields(i))
                monsterHuntRequests.Add(monsterHunt, CStr(monsterHunt.RequestId))
            End If
        Next

        fields = sections(6).Split(":"c)
        For i As Integer = 0 To fields.Length - 1
            If fields(i) <> "" Then
                Dim pirateHunt As New SixSlotStore("", fields(i))
                pirateHuntRequests.Add(pirateHunt, "ID" & pirateHunt.RequestId)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a new world from seed: monster and pirate hunts, item-search requests, goods, sales
    ''' records, islands and disk stones in that order, then sets up the squad with shipName. Seed 0
    ''' takes islands from the static island data and uses 10000001 wherever a random seed is
    ''' needed; any other seed rolls island stats and starting goods. caveItemSeed drives only the
    ''' rank-1 cave shuffle.
    ''' </summary>
    Public Sub GenerateWorld(ByVal seed As Integer, ByVal caveItemSeed As Integer, ByVal shipName As String)
        ClearAll()
        Dim rank1Caves(19), rank2Caves(19), rank3Caves(19), rank4Caves(19), rank5Caves(19) As Integer

        Dim island As StatBlock2, good As DeviceState, salesRecord As ChannelSet, caveItem As SevenSlotState

        Dim caveItemSeedValue As Integer

        ' Fifteen sub-seeds: index 0 and 6–9 for monsters, 1–4 for the rank 2–5 caves, 5 for the
        ' island order, and 10–14 for fleets.
        Dim seeds() As Integer = Calc.RandomInts(15, 1, 10000000, If(seed = 0, 10000001, seed))
        ' Each level draws 20 monster ids, one per island, from its own band: 1–5, 6–11, 12–17,
        ' 18–23 and 24–29.
        Dim level1Monsters() As Integer = Calc.RandomSpread(20, 1, 5, seeds(0)) : Dim level2Monsters() As Integer = Calc.RandomSpread(20, 6, 11, seeds(6)) : Dim level3Monsters() As Integer = Calc.RandomSpread(20, 12, 17, seeds(7))
        Dim level4Monsters() As Integer = Calc.RandomSpread(20, 18, 23, seeds(8)) : Dim level5Monsters() As Integer = Calc.RandomSpread(20, 24, 29, seeds(9))
        For islandId As Integer = 1 To 20
            For level As Integer = 1 To 5
                ' RequestId = (islandId − 1) × 5 + level, so island 3 level 2 is request 12 and
                ' the ids run 1 to 100.
                Dim monsterHunt As New SixSlotState("ID" & ((islandId - 1) * 5 + level)) : With monsterHunt
                    .RequestId = ((islandId - 1) * 5 + level) : .IslandId = islandId : .Level = level
                    Select Case level
                        Case 1 : .MonsterId = level1Monsters(islandId - 1)
                        Case 2 : .MonsterId = level2Monsters(islandId - 1)
                        Case 3 : .MonsterId = level3Monsters(islandId - 1)
                        Case 4 : .MonsterId = level4Monsters(islandId - 1)
                        Case 5 : .MonsterId = level5Monsters(islandId - 1)
                    End Select : End With
                monsterHuntRequests.Add(monsterHunt, "ID" & monsterHunt.RequestId)
            Next
        Next
        Dim level1Fleets(19) As Integer, level2Fleets(19) As Integer, level3Fleets(19) As Integer, level4Fleets(19) As Integer, level5Fleets(19) As Integer
        ' Fleet ids 1–100 are dealt by position mod 5, so level 1 gets 1, 6, …, 96 and level 2
        ' gets 2, 7, …, 97; shuffling each list then gives every island a distinct fleet at each
        ' level.
        For i As Integer = 1 To 100
            Select Case (i - 1) Mod 5
                Case 0 : level1Fleets((i - 1) \ 5) = i
                Case 1 : level2Fleets((i - 1) \ 5) = i
                Case 2 : level3Fleets((i - 1) \ 5) = i
                Case 3 : level4Fleets((i - 1) \ 5) = i
                Case 4 : level5Fleets((i - 1) \ 5) = i
            End Select
        Next

        Dim shuffledLevel1Fleets() As Integer = Calc.Shuffle(level1Fleets, seeds(10)), shuffledLevel2Fleets() As Integer = Calc.Shuffle(level2Fleets, seeds(11)), shuffledLevel3Fleets() As Integer = Calc.Shuffle(level3Fleets, seeds(12))
        Dim shuffledLevel4Fleets() As Integer = Calc.Shuffle(level4Fleets, seeds(13)), shuffledLevel5Fleets() As Integer = Calc.Shuffle(level5Fleets, seeds(14))
        For islandId As Integer = 1 To 20
            For level As Integer = 1 To 5
                Dim pirateHunt As New SixSlotStore("ID" & ((islandId - 1) * 5 + level)) : With pirateHunt
                    .RequestId = ((islandId - 1) * 5 + level) : .IslandId = islandId : .Level = level
                    Select Case level
                        Case 1 : .FleetId = shuffledLevel1Fleets(islandId - 1)
                        Case 2 : .FleetId = shuffledLevel2Fleets(islandId - 1)
                        Case 3 : .FleetId = shuffledLevel3Fleets(islandId - 1)
                        Case 4 : .FleetId = shuffledLevel4Fleets(islandId - 1)
                        Case 5 : .FleetId = shuffledLevel5Fleets(islandId - 1)
                    End Select : End With
                pirateHuntRequests.Add(pirateHunt, "ID" & pirateHunt.RequestId)
            Next
        Next

        ' Cave ids are dealt the same way by i Mod 5, with remainder 0 going to rank 5: rank 1
        ' holds 1, 6, …, 96 and rank 5 holds 5, 10, …, 100.
        For i As Integer = 1 To 100
            Select Case i Mod 5
                Case 0 : rank5Caves((i - 1) \ 5) = i
                Case 1 : rank1Caves((i - 1) \ 5) = i
                Case 2 : rank2Caves((i - 1) \ 5) = i
                Case 3 : rank3Caves((i - 1) \ 5) = i
                Case 4 : rank4Caves((i - 1) \ 5) = i
            End Select
        Next

        ' Only the rank-1 shuffle uses caveItemSeed; ranks 2–5 use the sub-seeds.
        caveItemSeedValue = If(caveItemSeed = 0, 10000001, caveItemSeed) : Dim shuffledRank1Caves() As Integer = Calc.Shuffle(rank1Caves, caveItemSeedValue) : Dim shuffledRank2Caves() As Integer = Calc.Shuffle(rank2Caves, seeds(1))
        Dim shuffledRank3Caves() As Integer = Calc.Shuffle(rank3Caves, seeds(2)) : Dim shuffledRank4Caves() As Integer = Calc.Shuffle(rank4Caves, seeds(3)) : Dim shuffledRank5Caves() As Integer = Calc.Shuffle(rank5Caves, seeds(4))
        Dim count1 As Integer = 0, count2 As Integer = 0, count3 As Integer = 0, count4 As Integer = 0, count5 As Integer = 0
        ' The k-th item of each rank from 2 to 5 goes to island islandOrder(k), so no island
        ' repeats within one rank.
        Dim islandOrder() As Integer = Calc.Shuffle(Calc.Sequence(1, 20), seeds(5))

        ' Items 326–415 become requests 1–90 with Level taken from the item's Rank; at most 20
        ' items may share a rank, the size of each cave list. Rank-1 requests get a cave but no
        ' island.
        For itemId As Integer = 326 To 415 'AからEタイプの洞窟データの初期化
            Dim item As ShipRecord = GameData.Index.GetItem(itemId) : caveItem = New SevenSlotState("ID" & itemId)
            With caveItem
                .ItemId = itemId : .RequestId = itemId - 325 : .Level = item.Rank
                Select Case .Level
                    Case 1 : .CaveId = shuffledRank1Caves(count1) : count1 += 1
                    Case 2 : .CaveId = shuffledRank2Caves(count2) : .IslandId = islandOrder(count2) : count2 += 1
                    Case 3 : .CaveId = shuffledRank3Caves(count3) : .IslandId = islandOrder(count3) : count3 += 1
                    Case 4 : .CaveId = shuffledRank4Caves(count4) : .IslandId = islandOrder(count4) : count4 += 1
                    Case 5 : .CaveId = shuffledRank5Caves(count5) : .IslandId = islandOrder(count5) : count5 += 1
                End Select : End With
            caveItems.Add(caveItem, "ID" & caveItem.RequestId)
        Next

        ' All 100 goods start undeveloped, with their base output copied from the static data.
        For goodId As Integer = 1 To 100
            good = New DeviceState("ID" & goodId)
            Dim item As ItemRecord2 = GameData.Index.GetTradeGood(goodId)
            With good
                .GoodId = goodId : .IslandId = 0 : .Flag = False : .BaseOutput = item.BaseOutput
            End With
            specialtyGoods.Add(good, "ID" & goodId)
        Next

        ' One sales record per island and good, with Id = (islandId − 1) × 100 + goodId, so island
        ' 2 good 5 is record 105.
        For islandId As Integer = 1 To 20
            For goodId As Integer = 1 To 100
                salesRecord = New ChannelSet("ID" & ((islandId - 1) * 100 + goodId)) : With salesRecord
                    .Id = ((islandId - 1) * 100 + goodId) : .IslandId = islandId : .GoodId = goodId : .AmountSold = 0
                End With
                salesRecords.Add(salesRecord, "ID" & salesRecord.Id)
            Next
        Next

        ' Seed 0 copies technologies and aptitudes from the static island records and gives each
        ' island its listed specialty good.
        If seed = 0 Then
            Dim records As Collection = GameData.Index.GetIslands()
            For Each record As ExtendedRecord In records
                With record
                    island = New StatBlock2("ID" & .Id) : island.IslandId = .Id : island.FloraFaunaTechnology = .FloraFaunaTechnology : island.FoodProcessingTechnology = .FoodProcessingTechnology : island.MineralTechnology = .MineralTechnology
                    island.JewelryTechnology = .JewelryTechnology : island.MetalworkingTechnology = .MetalworkingTechnology : island.FloraFaunaAptitude = .FloraFaunaAptitude : island.FoodProcessingAptitude = .FoodProcessingAptitude : island.MineralAptitude = .MineralAptitude : island.JewelryAptitude = .JewelryAptitude : island.MetalworkingAptitude = .MetalworkingAptitude
                    island.Friendship = 0
                    ' The island is added before SetProducingIsland and AddStock so the warehouse
                    ' lookup finds it; at port level 0 the 100 starting units are capped to
                    ' capacity 50 less any existing stock.
                    islands.Add(island, "ID" & island.IslandId) : SetProducingIsland(.SpecialtyGoodId, .Id) : AddStock(.SpecialtyGoodId, 100)
                End With
            Next
            GameData.CurrentVoyage.InitializeSquad(0, shipName)
        Else
            ' Random islands: technologies drawn from 2–25 and aptitudes from 1–10, each stat from
            ' its own entry of islandSeeds.
            Dim highMin As Integer = 2, highMax As Integer = 25, lowMin As Integer = 1, lowMax As Integer = 10, islandSeeds() As Integer = Calc.RandomInts(11, 1, 10000000, seed)
            Dim floraFaunaTechnologies() As Integer = Calc.RandomInts(20, highMin, highMax, islandSeeds(0)), foodProcessingTechnologies() As Integer = Calc.RandomInts(20, highMin, highMax, islandSeeds(1)), mineralTechnologies() As Integer = Calc.RandomInts(20, highMin, highMax, islandSeeds(2)), jewelryTechnologies() As Integer = Calc.RandomInts(20, highMin, highMax, islandSeeds(3)), metalworkingTechnologies() As Integer = Calc.RandomInts(20, highMin, highMax, islandSeeds(4))
            Dim floraFaunaAptitudes() As Integer = Calc.RandomInts(20, lowMin, lowMax, islandSeeds(5)), foodProcessingAptitudes() As Integer = Calc.RandomInts(20, lowMin, lowMax, islandSeeds(6)), mineralAptitudes() As Integer = Calc.RandomInts(20, lowMin, lowMax, islandSeeds(7)), jewelryAptitudes() As Integer = Calc.RandomInts(20, lowMin, lowMax, islandSeeds(8)), metalworkingAptitudes() As Integer = Calc.RandomInts(20, lowMin, lowMax, islandSeeds(9))
            ' Each island's starting good is drawn from goods 1–37 by Calc.RandomSpread.
            Dim startingGoods() As Integer = Calc.RandomSpread(20, 1, 37, islandSeeds(10)) '仲間になるキャラの初期化

            For islandIndex As Integer = 0 To 19
                Dim newIsland As New StatBlock2("ID" & (islandIndex + 1)) : With newIsland
                    .IslandId = islandIndex + 1 : .FloraFaunaTechnology = floraFaunaTechnologies(islandIndex) : .FoodProcessingTechnology = foodProcessingTechnologies(islandIndex) : .MineralTechnology = mineralTechnologies(islandIndex) : .JewelryTechnology = jewelryTechnologies(islandIndex) : .MetalworkingTechnology = metalworkingTechnologies(islandIndex)
                    .FloraFaunaAptitude = floraFaunaAptitudes(islandIndex) : .FoodProcessingAptitude = foodProcessingAptitudes(islandIndex) : .JewelryAptitude = jewelryAptitudes(islandIndex) : .MetalworkingAptitude = metalworkingAptitudes(islandIndex) : .MineralAptitude = mineralAptitudes(islandIndex)
                    .Friendship = 0 : .PortLevel = 0
                End With
                ' The key "ID" & (islandIndex + 1) equals "ID" & IslandId, as the keyed lookups
                ' require.
                islands.Add(newIsland, "ID" & (islandIndex + 1)) : SetProducingIsland(startingGoods(islandIndex), islandIndex + 1) : AddStock(startingGoods(islandIndex), 100)
            Next
            GameData.CurrentVoyage.InitializeSquad(0, shipName)
        End If

        ' The same seed (or 10000001) yields 100 per-cave seeds indexed by cave id − 1, so cave
        ' ids must run 1 to 100.
        Dim diskStoneSeeds() As Integer = Calc.RandomInts(100, 1, 10000000, If(seed = 0, 10000001, seed)) '円盤石の初期化
        Dim caves As Collection = GameData.Index.GetCaves() : Dim effectIds() As Integer, nameIds() As Integer

        For Each caveDef As CaveDefinition In caves
            With caveDef
                ' Both shuffles use the cave's seed; effects 1–29 are paired by position with the
                ' first 29 of the 35 shuffled name ids, giving each cave 29 stones and its own
                ' effect-to-name mapping.
                effectIds = Calc.Shuffle(Calc.Sequence(1, 29), diskStoneSeeds(.Id - 1)) : nameIds = Calc.Shuffle(Calc.Sequence(1, 35), diskStoneSeeds(.Id - 1))
                For index As Integer = 0 To effectIds.Length - 1
                    Dim newDiskStone As New Mark("ID" & .Id) : newDiskStone.CaveId = .Id : newDiskStone.EffectId = effectIds(index) : newDiskStone.NameId = nameIds(index)
                    diskStones.Add(newDiskStone)
                Next
            End With
        Next
    End Sub

    ''' <summary>
    ''' Redraws the cave and island of item-search requests 11–90 (items 336–415) whose level is 2
    ''' to 5, leaving rank-1 requests and requests 1–10 as they are. The sub-seeds come from the
    ''' fixed seed 1, so every call yields the same layout, and each request must already exist
    ''' under key "ID" &amp; RequestId.
    ''' </summary>
    Public Sub ReassignCaveItems()
        Dim seeds() As Integer = Calc.RandomInts(15, 1, 10000000, 1), count2 As Integer, count3 As Integer, count4 As Integer, count5 As Integer
        Dim caveItem As SevenSlotState
        Dim rank1Caves(19) As Integer, rank2Caves(19) As Integer, rank3Caves(19) As Integer, rank4Caves(19) As Integer, rank5Caves(19) As Integer
        For i As Integer = 1 To 100
            Select Case i Mod 5
                Case 0 : rank5Caves((i - 1) \ 5) = i
                Case 1 : rank1Caves((i - 1) \ 5) = i
                Case 2 : rank2Caves((i - 1) \ 5) = i
                Case 3 : rank3Caves((i - 1) \ 5) = i
                Case 4 : rank4Caves((i - 1) \ 5) = i
            End Select
        Next
        ' The rank lists are dealt exactly as in GenerateWorld, so each rank keeps the same set of
        ' cave ids.
        Dim shuffledRank2Caves() As Integer = Calc.Shuffle(rank2Caves, seeds(1)), shuffledRank3Caves() As Integer = Calc.Shuffle(rank3Caves, seeds(2)), shuffledRank4Caves() As Integer = Calc.Shuffle(rank4Caves, seeds(3)), shuffledRank5Caves() As Integer = Calc.Shuffle(rank5Caves, seeds(4))

        count2 = 0 : count3 = 0 : count4 = 0 : count5 = 0
        Dim islandOrder() As Integer = Calc.Shuffle(Calc.Sequence(1, 20), seeds(5))

        For itemId As Integer = 336 To 415
            Dim ship As ShipRecord = GameData.Index.GetItem(itemId) : caveItem = DirectCast(caveItems("ID" & (itemId - 325)), SevenSlotState)
            With caveItem
                Select Case .Level
                    Case 1
                    Case 2 : .CaveId = shuffledRank2Caves(count2) : .IslandId = islandOrder(count2) : count2 += 1
                    Case 3 : .CaveId = shuffledRank3Caves(count3) : .IslandId = islandOrder(count3) : count3 += 1
                    Case 4 : .CaveId = shuffledRank4Caves(count4) : .IslandId = islandOrder(count4) : count4 += 1
                    Case 5 : .CaveId = shuffledRank5Caves(count5) : .IslandId = islandOrder(count5) : count5 += 1
                End Select
            End With
        Next
    End Sub

    ''' <summary>
    ''' Name id of the stone with this effect in this cave; 0 when none matches.
    ''' </summary>
    Public Function GetDiskStoneNameId(ByVal caveId As Integer, ByVal effectId As Integer) As Integer
        Dim result As Integer = 0
        For Each entry As Mark In diskStones
            With entry
                If .CaveId = caveId AndAlso .EffectId = effectId Then result = .NameId : Exit For
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Whether the stone with this effect in this cave is identified; False when none matches.
    ''' </summary>
    Public Function IsDiskStoneIdentified(ByVal caveId As Integer, ByVal effectId As Integer) As Boolean
        Dim result As Boolean = False
        For Each entry As Mark In diskStones
            With entry
                If .CaveId = caveId AndAlso .EffectId = effectId Then result = .Identified : Exit For
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Marks the stone identified so GetIdentifiedDiskStoneRows lists it.
    ''' </summary>
    Public Sub IdentifyDiskStone(ByVal caveId As Integer, ByVal effectId As Integer)
        For Each entry As Mark In diskStones
            With entry
                If .CaveId = caveId AndAlso .EffectId = effectId Then .Identified = True : Exit For
            End With
        Next
    End Sub

    ''' <summary>
    ''' Rows for identified stones in this cave other than the Rewrite effect: 0 as a leading value,
    ''' the effect's name followed by "の円盤石", its description from GetDiskStoneEffectText, and the
    ''' effect id.
    ''' </summary>
    Public Function GetIdentifiedDiskStoneRows(ByVal caveId As Integer) As ArrayList
        Dim result As New ArrayList, effect As FlagRecord, listRow As Row
        For Each entry As Mark In diskStones
            With entry
                If .CaveId = caveId AndAlso .EffectId <> CaveScreen.DiskStoneEffect.Rewrite AndAlso .Identified = True Then
                    effect = GameData.Index.GetDiskStoneEffect(.EffectId) : listRow = New Row(3)
                    listRow.SetCell(0, 0) : listRow.SetCell(1, effect.Text & "の円盤石") : listRow.SetCell(2, GetDiskStoneEffectText(.EffectId))
                    listRow.SetCell(3, .EffectId)
                    result.Add(listRow)
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Fixed description for effect ids 1–29; any other id gives an empty string.
    ''' </summary>
    Public Function GetDiskStoneEffectText(ByVal effectId As Integer) As String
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

    ''' <summary>
    ''' Adds one production tick to each developed good. Production plus the stored remainder is
    ''' divided by a PlayType step size from 10 to 40; the quotient becomes new stock and the
    ''' remainder carries over, then the gain is capped at the island's warehouse capacity.
    ''' </summary>
    Public Sub ProduceGoods()
        Dim stepSize As Integer
        Select Case GameData.Text.PlayType
            Case 0 : stepSize = 10
            Case 1 : stepSize = 15
            Case 2 : stepSize = 20
            Case 3 : stepSize = 30
            Case Else : stepSize = 40
        End Select
        Dim capacity As Integer, gain As Integer, quotient As Integer
        For Each good As DeviceState In specialtyGoods
            With good
                If .IslandId > 0 Then
                    gain = ComputeProduction(.BaseOutput, .InvestmentCount) + .ProductionRemainder
                    ' At PlayType 2 (step 20), production 22 with remainder 15 gives 37, so 1 unit
                    ' is added and 17 is carried; a total below the step is carried whole and adds
                    ' nothing.
                    If gain < stepSize Then .ProductionRemainder = gain : gain = 0 Else quotient = gain \ stepSize : .ProductionRemainder = gain Mod stepSize : gain = quotient
                    capacity = CInt(GetIslandWarehouseCapacity(.IslandId))
                    ' A full warehouse makes the gain zero or negative, and only a positive gain
                    ' is added, so this never lowers stock; units cut by the cap are not carried
                    ' over.
                    If capacity < .Stock + gain Then gain = capacity - .Stock
                    If gain > 0 Then .Stock += gain
                End If
            End With
        Next
    End Sub
End Class
