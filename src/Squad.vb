''' <summary>
''' 見聞録　クエストの保存
''' </summary>
Public Class Squad
    ''' <summary>
    ''' Holds the units of each group, the troop slots and the player stats. Load and
    ''' InitializeSquad clear all three and rebuild them from scratch.
    ''' </summary>
    Private shipyardShips As New Collection '//見聞録　冒険者
    ''' <summary>
    ''' Keyed by "ID" plus the troop id, so there is one slot per id. Adding a second slot with the
    ''' same key throws, and RemoveCargo and DiscardCargo delete slots by this key.
    ''' </summary>
    Private cargoList As New Collection '//見聞録　所持品の保存

    Private shipStats As PlayerStats '//見聞録　クエストデータ

    Private Sub ClearAll()
        Me.shipyardShips.Clear()
        Me.cargoList.Clear()
        Me.shipStats = Nothing
    End Sub

    ''' <remarks>クエストデータをコンフィグからロード</remarks>
    Public Sub Load(ByVal data As String)
        ' The text layout is stats "/" units "/" troops, with the entries inside each part
        ' separated by ":". The first two parts are required, and the troop part may be absent.
        Dim parts() As String = data.Split("/"c)
        Dim entries() As String
        ' Cleared first so that a load replaces the current state instead of adding to it.
        Me.ClearAll()
        'クエストデータの生成
        Me.shipStats = New PlayerStats("王国見聞録", parts(0))

        '冒険者データの生成
        entries = parts(1).Split(":"c)
        For i As Integer = 0 To entries.Length - 1
            ' Empty entries, such as those from an empty unit part, are skipped rather than
            ' parsed.
            If entries(i) <> "" Then
                Dim ship As New UnitSlot("", entries(i))
                Me.shipyardShips.Add(ship)
            End If
        Next

        '備品データの生成
        If parts.Length >= 3 Then
            entries = parts(2).Split(":"c)
            For i As Integer = 0 To entries.Length - 1
                If entries(i) <> "" Then
                    Dim cargo As New SquadSlot("", entries(i))
                    ' If a troop id appears twice in the text, this Add throws on the duplicate
                    ' key.
                    Me.cargoList.Add(cargo, "ID" & cargo.GoodsId)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes stats, units and troops in the three-part layout that Load reads, joined by "/" even
    ''' when a part has no entries.
    ''' </summary>
    Public Function Serialize() As String
        Dim parts(2) As String
        parts(0) = Me.shipStats.Serialize
        For Each ship As UnitSlot In Me.shipyardShips
            parts(1) += ship.Serialize & ":"
        Next

        ' The loop leaves a ":" after every entry, the last one included; for example, units a and
        ' b give "a:b:" before this step.
        parts(1) = Calc.TrimLastChar(parts(1))

        For Each cargo As SquadSlot In Me.cargoList
            parts(2) += cargo.Serialize & ":"
        Next
        parts(2) = Calc.TrimLastChar(parts(2))

        Return String.Join("/", parts)
    End Function

    ''' <summary>
    ''' Builds one row per profile, with columns 0 to 12. The column order does not follow the Value
    ''' numbering: MaxCannons comes before RequiredCrew, Speed before Handling, CrewPerRoom before FoodPerRoom, and
    ''' Id is last.
    ''' </summary>
    Public Function BuildShipTypeRows() As ArrayList
        Dim rows As New ArrayList
        Dim shipTypes As Collection = GameData.Index.GetShipTypes
        For Each shipType As ProfileRecord In shipTypes
            With shipType '//冒険者の宿
                Dim row As New Row(12)
                row.SetCell(0, .Name)
                row.SetCell(1, .Price)
                row.SetCell(2, .MaxDurability)
                row.SetCell(3, .MaxCannons)
                row.SetCell(4, .RequiredCrew)
                row.SetCell(5, .Speed)
                row.SetCell(6, .Handling)
                row.SetCell(7, .MaxRooms)
                row.SetCell(8, .CrewPerRoom)
                row.SetCell(9, .FoodPerRoom)
                row.SetCell(10, .CargoPerRoom)
                row.SetCell(11, .ShotsPerRoom)
                row.SetCell(12, .Id)

                rows.Add(row)
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' 備品リスト
    ''' </summary>
    Public Function BuildCrewRoleRows() As ArrayList
        Dim list As New ArrayList
        ' Roles 1 to 7 are always listed. Roles 8, 9 and 10 follow only when HasGalley, HasMaterialRoom and
        ' HasInfirmary are set, in that order. Column 0 is always 0 and column 4 holds the role number.
        For i As Integer = 1 To 7
            Dim c As New Row(4)
            c.SetCell(0, 0)
            c.SetCell(1, GameData.Progress.GetRoleName(i))
            c.SetCell(2, GameData.Progress.GetRoleHolderName(i))
            c.SetCell(3, GameData.Progress.GetAptitudeDescription(i))
            c.SetCell(4, i)

            list.Add(c)
        Next

        With Me.shipStats
            If .HasGalley Then
                Dim c As New Row(4)
                c.SetCell(0, 0)
                c.SetCell(1, GameData.Progress.GetRoleName(PartyRoster.ShipRole.Cook))
                c.SetCell(2, GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Cook))
                c.SetCell(3, GameData.Progress.GetAptitudeDescription(PartyRoster.ShipRole.Cook))
                c.SetCell(4, 8)
                list.Add(c)
            End If
            If .HasMaterialRoom Then
                Dim c As New Row(4)
                c.SetCell(0, 0)
                c.SetCell(1, GameData.Progress.GetRoleName(PartyRoster.ShipRole.Shipwright))
                c.SetCell(2, GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Shipwright))
                c.SetCell(3, GameData.Progress.GetAptitudeDescription(PartyRoster.ShipRole.Shipwright))
                c.SetCell(4, 9)
                list.Add(c)
            End If
            If .HasInfirmary Then
                Dim c As New Row(4)
                c.SetCell(0, 0)
                c.SetCell(1, GameData.Progress.GetRoleName(PartyRoster.ShipRole.Doctor))
                c.SetCell(2, GameData.Progress.GetRoleHolderName(PartyRoster.ShipRole.Doctor))
                c.SetCell(3, GameData.Progress.GetAptitudeDescription(PartyRoster.ShipRole.Doctor))
                c.SetCell(4, 10)
                list.Add(c)
            End If

        End With

        Return list
    End Function

    ''' <summary>
    ''' 所持金
    ''' </summary>
    Public Function GetCargoRows(Optional ByVal includeLocalGoods As Boolean = False) As ArrayList
        ' With includeLocalGoods False, only troops whose location differs from the current one are listed; with includeLocalGoods
        ' True, every slot is listed. The price column is always for the current location.
        Dim rows As New ArrayList
        For Each cargo As SquadSlot In Me.cargoList
            With cargo
                Dim listed As Boolean = False
                If includeLocalGoods = False Then
                    If GameData.Master.GetProducingIsland(.GoodsId) <> GameData.Text.CurrentIsland Then
                        listed = True
                    End If
                Else
                    listed = True
                End If
                If listed Then
                    Dim row As New Row(2)
                    row.SetCell(0, .GoodsId)
                    row.SetCell(1, .Amount)
                    row.SetCell(2, GameData.Master.GetSalePrice(.GoodsId, GameData.Text.CurrentIsland))
                    rows.Add(row)
                End If
            End With
        Next
        Return rows
    End Function

    Public Sub AddCargo(ByVal goodsId As Integer, ByVal amount As Integer)
        ' Adds to the existing slot for the id if there is one, so the list never holds two slots
        ' for one id.
        Dim found As Boolean = False
        For Each cargo As SquadSlot In Me.cargoList
            With cargo
                If .GoodsId = goodsId Then
                    .Amount += amount
                    found = True
                    Exit For
                End If
            End With
        Next
        If found = False Then
            Dim newCargo As New SquadSlot("ID" & goodsId)
            With newCargo
                .GoodsId = goodsId
                .Amount = amount
            End With
            ' Uses the same key form as Load, so RemoveCargo and DiscardCargo can find the slot.
            Me.cargoList.Add(newCargo, "ID" & goodsId)
        End If
    End Sub

    Public Sub ClearCargo()
        Me.cargoList.Clear()
    End Sub
    ''' <summary>
    '''ランダムなアイテムを取り出す
    ''' </summary>
    Public Function TryPickRandomCargo(ByRef goodsId As Integer, ByRef amount As Integer) As Boolean
        ' Returns False and leaves goodsId and amount unchanged when no troops are held. Nothing is removed
        ' from the list here.
        Dim picked As Boolean = False

        '//アイテムを持っているなら
        If Me.cargoList.Count > 0 Then
            Dim pickIndex As Integer = Calc.RandomBetween(0, Me.cargoList.Count - 1)
            Dim index As Integer = 0
            For Each cargo As SquadSlot In Me.cargoList
                With cargo
                    If index = pickIndex Then
                        goodsId = .GoodsId
                        ' The amount is drawn from 1 up to the slot's amount, then capped by
                        ' SizeClass of the ShipTypeId profile: 1 caps it at 5, 2 at 25 and 3 at 100, while
                        ' any other value leaves it uncapped. For example, 40 held with SizeClass of
                        ' 2 gives at most 25.
                        amount = Calc.RandomBetween(1, .Amount)
                        Dim shipType As ProfileRecord = GameData.Index.GetShipType(Me.shipStats.ShipTypeId)
                        Select Case shipType.SizeClass
                            Case 1
                                If amount > 5 Then amount = 5
                            Case 2
                                If amount > 25 Then amount = 25
                            Case 3
                                If amount > 100 Then amount = 100
                        End Select
                        picked = True
                        Exit For
                    End If
                    index += 1
                End With
            Next
        End If

        Return picked
    End Function

    Public Sub RemoveCargo(ByVal goodsId As Integer, ByVal amount As Integer)
        ' An id that is not held changes nothing. The slot is dropped only when its amount reaches
        ' exactly 0, and removal waits until the loop has ended.
        Dim emptied As Boolean = False
        For Each cargo As SquadSlot In Me.cargoList
            With cargo
                If .GoodsId = goodsId Then
                    .Amount -= amount
                    If .Amount = 0 Then
                        emptied = True
                    End If
                    Exit For
                End If
            End With
        Next
        If emptied Then
            Me.cargoList.Remove("ID" & goodsId)
        End If
    End Sub

    Public Sub DiscardCargo(ByVal amount As Integer)
        ' Takes amount from the slots in list order, removing each slot it empties. For example, slots
        ' of 3 and 10 with amount 5: the first is removed and the second falls to 8. A slot holding
        ' exactly amount stays in the list at 0. If amount exceeds the total, every slot is removed and
        ' the remainder is ignored.
        Dim cargo As SquadSlot
        For Each cargo In Me.cargoList
            With cargo
                If .Amount >= amount Then
                    .Amount -= amount
                    Return
                Else
                    amount -= .Amount
                    Me.cargoList.Remove("ID" & .GoodsId)
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Sums the amounts over all slots, whereas CargoSlotCount counts distinct troop ids.
    ''' </summary>
    Public Function TotalCargo() As Integer
        Dim total As Integer = 0
        Dim cargo As SquadSlot
        For Each cargo In Me.cargoList
            total += cargo.Amount
        Next
        Return total
    End Function
    Public Function CargoSlotCount() As Integer
        Return Me.cargoList.Count
    End Function


    ''' <summary>
    ''' HPを設定する（マックスで）
    ''' </summary>
    Public Sub RefillShots()
        ' Shots becomes ShotsPerRoom of the ShipTypeId profile times ShotRooms, for example 8 × 3 = 24. When
        ' ShipTypeId is 0, Shots keeps its value.
        If Me.shipStats.ShipTypeId > 0 Then
            Dim shipType As ProfileRecord = GameData.Index.GetShipType(Me.shipStats.ShipTypeId)
            Me.shipStats.Shots = shipType.ShotsPerRoom * Me.shipStats.ShotRooms
        End If
    End Sub
    ''' <summary>
    ''' 宿名
    ''' </summary>
    Public Function GetShipTypeName(ByVal shipTypeId As Integer) As String
        Dim name As String
        ' Any exception from the lookup yields "不明" instead of propagating. GetCannonName has no
        ' such guard.
        Try
            Dim shipType As ProfileRecord = GameData.Index.GetShipType(shipTypeId)
            name = shipType.Name
        Catch ex As Exception
            name = "不明"
        End Try
        Return name
    End Function
    ''' <summary>
    ''' 部位名
    ''' </summary>
    Public Function GetCannonName(ByVal cannonId As Integer) As String
        Dim name As String = ""
        Dim cannon As Territory = GameData.Index.GetCannon(cannonId)
        name = cannon.Name
        Return name
    End Function
    Public Function GetCannonRows() As ArrayList
        Dim cannons As Collection = GameData.Index.GetCannons
        Dim rows As New ArrayList
        For Each cannon As Territory In cannons
            With cannon '//部位リスト
                Dim row As New Row(4)
                row.SetCell(0, 0)
                row.SetCell(1, .Name)
                row.SetCell(2, .Price)
                row.SetCell(3, .Power)
                row.SetCell(4, .Id)

                rows.Add(row)
            End With
        Next
        Return rows
    End Function
    ''' <summary>
    ''' 名前リスト
    ''' </summary>
    Public Function GetShipyardShipNames(ByVal islandId As Integer) As Row
        ' Fills columns 0, 1 and 2, in list order, with the names of units in group islandId.
        ' InitializeSquad gives each group three units.
        Dim names As New Row(2)
        Dim column As Integer = 0
        For Each ship As UnitSlot In Me.shipyardShips
            With ship
                If .IslandId = islandId Then
                    names.SetCell(column, Me.GetShipTypeName(.ShipTypeId))
                    column += 1
                End If
            End With
        Next
        Return names
    End Function
    ''' <summary>
    ''' HP
    ''' </summary>
    Public Function GetShipyardRows(ByVal islandId As Integer) As ArrayList
        Dim rows As New ArrayList
        For Each ship As UnitSlot In Me.shipyardShips
            With ship
                If .IslandId = islandId Then
                    Dim shipType As ProfileRecord = GameData.Index.GetShipType(.ShipTypeId)
                    Dim row As New Row(9)
                    row.SetCell(0, 0)
                    row.SetCell(1, shipType.Name)
                    row.SetCell(2, shipType.Price)
                    ' The level column turns red when the current level is below it.
                    If GameData.Text.Money < shipType.Price Then
                        row.SetColor(2, "ff0000")
                    End If
                    row.SetCell(3, shipType.MaxDurability)
                    row.SetCell(4, shipType.MaxCannons)
                    row.SetCell(5, shipType.RequiredCrew)
                    row.SetCell(6, shipType.Speed)
                    row.SetCell(7, shipType.Handling)
                    row.SetCell(8, shipType.MaxRooms)
                    row.SetCell(9, shipType.Id)
                    rows.Add(row)
                End If
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' After this, with ShipTypeId at 0, CalculateTradeInValue and CalculateCargoCapacity return 0 and
    ''' RefillShots changes nothing.
    ''' </summary>
    Public Sub ResetShipStats()
        With Me.shipStats
            .ShipTypeId = 0
            .CannonId = 0
            .Cannons = 0
            .Crew = 0
            .InjuredCrew = 0
            .Discontent = 0
        End With
    End Sub
    ''' <summary>
    ''' クエストデータの取得
    ''' </summary>
    ''' <remarks>主に保存用</remarks>
    Public Function GetShipStats() As PlayerStats
        Return Me.shipStats
    End Function
    Public Sub SetShipStats(ByVal stats As PlayerStats)
        Me.shipStats = stats
    End Sub
    ''' <summary>
    ''' 所持金の計算
    ''' </summary>
    Public Function CalculateTradeInValue() As Integer
        ' The trade-in value is half of Price, rounded down by integer division, plus the cannon
        ' Price times Cannons when CannonId is set. For example, ship Price 15, cannon Price 4 and
        ' Cannons 2 give 7 + 8 = 15.
        Dim tradeInValue As Integer = 0
        If Me.shipStats.ShipTypeId > 0 Then
            Dim shipType As ProfileRecord
            Dim cannon As Territory
            With Me.shipStats
                shipType = GameData.Index.GetShipType(.ShipTypeId)
                tradeInValue = shipType.Price \ 2
                If .CannonId > 0 Then
                    cannon = GameData.Index.GetCannon(.CannonId)
                    tradeInValue += cannon.Price * .Cannons
                End If
            End With

        End If
        Return tradeInValue
    End Function
    ''' <summary>
    ''' HP（数値）
    ''' </summary>
    Public Function CalculateCargoCapacity() As Integer
        ' Production is CargoRooms times CargoPerRoom of the ShipTypeId profile, or 0 when ShipTypeId is 0. For
        ' example, a new game's CargoRooms of 3 with CargoPerRoom of 5 gives 15.
        Dim capacity As Integer
        If Me.shipStats.ShipTypeId > 0 Then
            Dim shipType As ProfileRecord
            shipType = GameData.Index.GetShipType(Me.shipStats.ShipTypeId)
            capacity = Me.shipStats.CargoRooms * shipType.CargoPerRoom
        Else
            capacity = 0
        End If
        Return capacity
    End Function

    ''' <summary>
    ''' 新しいクエストデータ
    ''' </summary>
    Public Sub InitializeSquad(ByVal seed As Integer, ByVal shipName As String)
        '//初期化
        Me.ClearAll()
        'クエストデータの生成
        Me.shipStats = New PlayerStats("王国見聞録")
        ' These starting values are the same for every new game, whatever seed is.
        With Me.shipStats
            .ShipTypeId = 1
            .FoodRooms = 1
            .CrewRooms = 1
            .CargoRooms = 3
            .ShotRooms = 1
            .CannonId = 1
            .Cannons = 2
            .Shots = 24
            .Durability = 20
            .Crew = 6
            .ShipName = shipName
        End With

        '冒険者データの生成
        If seed = 0 Then
            '//選択なし　初期冒険者を登録
            Dim islands As Collection = GameData.Index.GetIslands
            ' When seed is 0, each extended record gives three units, taken from SmallShipTypeId, MediumShipTypeId and
            ' LargeShipTypeId and grouped by the record id.
            For Each island As ExtendedRecord In islands
                With island
                    ' The three slots share one "ID" string, which does no harm because
                    ' shipyardShips.Add is given no key.
                    Dim ship As New UnitSlot("ID" & .Id)
                    ship.IslandId = .Id
                    ship.ShipTypeId = .SmallShipTypeId
                    Me.shipyardShips.Add(ship)
                    ship = Nothing
                    ship = New UnitSlot("ID" & .Id)
                    ship.IslandId = .Id
                    ship.ShipTypeId = .MediumShipTypeId
                    Me.shipyardShips.Add(ship)
                    ship = Nothing
                    ship = New UnitSlot("ID" & .Id)
                    ship.IslandId = .Id
                    ship.ShipTypeId = .LargeShipTypeId
                    Me.shipyardShips.Add(ship)
                    ship = Nothing

                End With
            Next
        Else
            ' Any other seed is passed to Calc.RandomInts as its last argument. Each group from 1
            ' to 20 then gets one unit from each of three picks made over 1–8, 9–16 and 17–24.
            ' Each pick must return at least 20 values, since index i - 1 runs up to 19.
            Dim seeds() As Integer = Calc.RandomInts(3, 1, 10000000, seed)
            Dim firstShipTypes() As Integer = Calc.RandomSpread(20, 1, 8, seeds(0))
            Dim secondShipTypes() As Integer = Calc.RandomSpread(20, 9, 16, seeds(1))
            Dim thirdShipTypes() As Integer = Calc.RandomSpread(20, 17, 24, seeds(2))

            For i As Integer = 1 To 20
                Dim ship As New UnitSlot("ID" & i)
                ship.IslandId = i
                ship.ShipTypeId = firstShipTypes(i - 1)
                Me.shipyardShips.Add(ship)
                ship = Nothing
                ship = New UnitSlot("ID" & i)
                ship.IslandId = i
                ship.ShipTypeId = secondShipTypes(i - 1)
                Me.shipyardShips.Add(ship)
                ship = Nothing
                ship = New UnitSlot("ID" & i)
                ship.IslandId = i
                ship.ShipTypeId = thirdShipTypes(i - 1)
                Me.shipyardShips.Add(ship)
                ship = Nothing
            Next
        End If
    End Sub
End Class
