''' <summary>
''' 見聞録　クエストの保存
''' </summary>
Public Class Squad
    ''' <summary>
    ''' Holds the units of each group, the troop slots and the player stats. Load and
    ''' InitializeSquad clear all three and rebuild them from scratch.
    ''' </summary>
    Private unitList As New Collection '//見聞録　冒険者
    ''' <summary>
    ''' Keyed by "ID" plus the troop id, so there is one slot per id. Adding a second slot with the
    ''' same key throws, and RemoveTroops and ConsumeTroops delete slots by this key.
    ''' </summary>
    Private troopList As New Collection '//見聞録　所持品の保存

    Private config As PlayerStats '//見聞録　クエストデータ

    Private Sub ClearAll()
        Me.unitList.Clear()
        Me.troopList.Clear()
        Me.config = Nothing
    End Sub

    ''' <remarks>クエストデータをコンフィグからロード</remarks>
    Public Sub Load(ByVal cmd As String)
        ' The text layout is stats "/" units "/" troops, with the entries inside each part
        ' separated by ":". The first two parts are required, and the troop part may be absent.
        Dim ary() As String = cmd.Split("/"c)
        Dim ary2() As String
        ' Cleared first so that a load replaces the current state instead of adding to it.
        Me.ClearAll()
        'クエストデータの生成
        Me.config = New PlayerStats("王国見聞録", ary(0))

        '冒険者データの生成
        ary2 = ary(1).Split(":"c)
        For i As Integer = 0 To ary2.Length - 1
            ' Empty entries, such as those from an empty unit part, are skipped rather than
            ' parsed.
            If ary2(i) <> "" Then
                Dim k As New UnitSlot("", ary2(i))
                Me.unitList.Add(k)
            End If
        Next

        '備品データの生成
        If ary.Length >= 3 Then
            ary2 = ary(2).Split(":"c)
            For i As Integer = 0 To ary2.Length - 1
                If ary2(i) <> "" Then
                    Dim c As New SquadSlot("", ary2(i))
                    ' If a troop id appears twice in the text, this Add throws on the duplicate
                    ' key.
                    Me.troopList.Add(c, "ID" & c.TroopId)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes stats, units and troops in the three-part layout that Load reads, joined by "/" even
    ''' when a part has no entries.
    ''' </summary>
    Public Function Serialize() As String
        Dim ary(2) As String
        ary(0) = Me.config.Serialize
        For Each k As UnitSlot In Me.unitList
            ary(1) += k.Serialize & ":"
        Next

        ' The loop leaves a ":" after every entry, the last one included; for example, units a and
        ' b give "a:b:" before this step.
        ary(1) = Calc.TrimLastChar(ary(1))

        For Each c As SquadSlot In Me.troopList
            ary(2) += c.Serialize & ":"
        Next
        ary(2) = Calc.TrimLastChar(ary(2))

        Dim str As String = String.Join("/", ary)
        Return str
    End Function

    ''' <summary>
    ''' Builds one row per profile, with columns 0 to 12. The column order does not follow the Value
    ''' numbering: MaxCannons comes before RequiredCrew, Speed before Handling, CrewPerRoom before FoodPerRoom, and
    ''' Id is last.
    ''' </summary>
    Public Function BuildCityList() As ArrayList
        Dim l As New ArrayList
        Dim hosList As Collection = GameData.Index.GetShipTypes
        For Each hos As ProfileRecord In hosList
            With hos '//冒険者の宿
                Dim c As New Row(12)
                c.SetCell(0, .Name)
                c.SetCell(1, .Price)
                c.SetCell(2, .MaxDurability)
                c.SetCell(3, .MaxCannons)
                c.SetCell(4, .RequiredCrew)
                c.SetCell(5, .Speed)
                c.SetCell(6, .Handling)
                c.SetCell(7, .MaxRooms)
                c.SetCell(8, .CrewPerRoom)
                c.SetCell(9, .FoodPerRoom)
                c.SetCell(10, .CargoPerRoom)
                c.SetCell(11, .ShotsPerRoom)
                c.SetCell(12, .Id)

                l.Add(c)
            End With
        Next
        Return l
    End Function

    ''' <summary>
    ''' 備品リスト
    ''' </summary>
    Public Function BuildBuildingRows() As ArrayList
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

        With Me.config
            If .HasGalley Then
                Dim c As New Row(4)
                c.SetCell(0, 0)
                c.SetCell(1, GameData.Progress.GetRoleName(8))
                c.SetCell(2, GameData.Progress.GetRoleHolderName(8))
                c.SetCell(3, GameData.Progress.GetAptitudeDescription(8))
                c.SetCell(4, 8)
                list.Add(c)
            End If
            If .HasMaterialRoom Then
                Dim c As New Row(4)
                c.SetCell(0, 0)
                c.SetCell(1, GameData.Progress.GetRoleName(9))
                c.SetCell(2, GameData.Progress.GetRoleHolderName(9))
                c.SetCell(3, GameData.Progress.GetAptitudeDescription(9))
                c.SetCell(4, 9)
                list.Add(c)
            End If
            If .HasInfirmary Then
                Dim c As New Row(4)
                c.SetCell(0, 0)
                c.SetCell(1, GameData.Progress.GetRoleName(10))
                c.SetCell(2, GameData.Progress.GetRoleHolderName(10))
                c.SetCell(3, GameData.Progress.GetAptitudeDescription(10))
                c.SetCell(4, 10)
                list.Add(c)
            End If

        End With

        Return list
    End Function

    ''' <summary>
    ''' 所持金
    ''' </summary>
    Public Function GetTroopRows(Optional ByVal e As Boolean = False) As ArrayList
        ' With e False, only troops whose location differs from the current one are listed; with e
        ' True, every slot is listed. The price column is always for the current location.
        Dim n As New ArrayList
        For Each c As SquadSlot In Me.troopList
            With c
                Dim flg As Boolean = False
                If e = False Then
                    If GameData.Master.GetProducingIsland(.TroopId) <> GameData.Text.CurrentIsland Then
                        flg = True
                    End If
                Else
                    flg = True
                End If
                If flg Then
                    Dim l As New Row(2)
                    l.SetCell(0, .TroopId)
                    l.SetCell(1, .Amount)
                    l.SetCell(2, GameData.Master.GetSalePrice(.TroopId, GameData.Text.CurrentIsland))
                    n.Add(l)
                End If
            End With
        Next
        Return n
    End Function

    Public Sub AddTroops(ByVal id As Integer, ByVal su As Integer)
        ' Adds to the existing slot for the id if there is one, so the list never holds two slots
        ' for one id.
        Dim flg As Boolean = False
        For Each c As SquadSlot In Me.troopList
            With c
                If .TroopId = id Then
                    .Amount += su
                    flg = True
                    Exit For
                End If
            End With
        Next
        If flg = False Then
            Dim col As New SquadSlot("ID" & id)
            With col
                .TroopId = id
                .Amount = su
            End With
            ' Uses the same key form as Load, so RemoveTroops and ConsumeTroops can find the slot.
            Me.troopList.Add(col, "ID" & id)
        End If
    End Sub

    Public Sub ClearTroops()
        Me.troopList.Clear()
    End Sub
    ''' <summary>
    '''ランダムなアイテムを取り出す
    ''' </summary>
    Public Function TryPickRandomTroop(ByRef id As Integer, ByRef su As Integer) As Boolean
        ' Returns False and leaves id and su unchanged when no troops are held. Nothing is removed
        ' from the list here.
        Dim flg As Boolean = False

        '//アイテムを持っているなら
        If Me.troopList.Count > 0 Then
            Dim r As Integer = Calc.RandomBetween(0, Me.troopList.Count - 1)
            Dim c As Integer = 0
            For Each k As SquadSlot In Me.troopList
                With k
                    If c = r Then
                        id = .TroopId
                        ' The amount is drawn from 1 up to the slot's amount, then capped by
                        ' SizeClass of the SkillId profile: 1 caps it at 5, 2 at 25 and 3 at 100, while
                        ' any other value leaves it uncapped. For example, 40 held with SizeClass of
                        ' 2 gives at most 25.
                        su = Calc.RandomBetween(1, .Amount)
                        Dim item As ProfileRecord = GameData.Index.GetShipType(Me.config.ShipTypeId)
                        Select Case item.SizeClass
                            Case 1
                                If su > 5 Then su = 5
                            Case 2
                                If su > 25 Then su = 25
                            Case 3
                                If su > 100 Then su = 100
                        End Select
                        flg = True
                        Exit For
                    End If
                    c += 1
                End With
            Next
        End If

        Return flg
    End Function

    Public Sub RemoveTroops(ByVal id As Integer, ByVal su As Integer)
        ' An id that is not held changes nothing. The slot is dropped only when its amount reaches
        ' exactly 0, and removal waits until the loop has ended.
        Dim flg As Boolean = False
        For Each c As SquadSlot In Me.troopList
            With c
                If .TroopId = id Then
                    .Amount -= su
                    If .Amount = 0 Then
                        flg = True
                    End If
                    Exit For
                End If
            End With
        Next
        If flg Then
            Me.troopList.Remove("ID" & id)
        End If
    End Sub

    Public Sub ConsumeTroops(ByVal su As Integer)
        ' Takes su from the slots in list order, removing each slot it empties. For example, slots
        ' of 3 and 10 with su 5: the first is removed and the second falls to 8. A slot holding
        ' exactly su stays in the list at 0. If su exceeds the total, every slot is removed and
        ' the remainder is ignored.
        Dim col As SquadSlot
        For Each col In Me.troopList
            With col
                If .Amount >= su Then
                    .Amount -= su
                    Return
                Else
                    su -= .Amount
                    Me.troopList.Remove("ID" & .TroopId)
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Sums the amounts over all slots, whereas TroopSlotCount counts distinct troop ids.
    ''' </summary>
    Public Function TotalTroops() As Integer
        Dim euro As Integer = 0
        Dim col As SquadSlot
        For Each col In Me.troopList
            euro += col.Amount
        Next
        Return euro
    End Function
    Public Function TroopSlotCount() As Integer
        Return Me.troopList.Count
    End Function


    ''' <summary>
    ''' HPを設定する（マックスで）
    ''' </summary>
    Public Sub RecalculateLimit()
        ' Shots becomes ShotsPerRoom of the SkillId profile times Turns, for example 8 × 3 = 24. When
        ' SkillId is 0, Shots keeps its value.
        If Me.config.ShipTypeId > 0 Then
            Dim h As ProfileRecord = GameData.Index.GetShipType(Me.config.ShipTypeId)
            Me.config.Shots = h.ShotsPerRoom * Me.config.ShotRooms
        End If
    End Sub
    ''' <summary>
    ''' 宿名
    ''' </summary>
    Public Function GetCityName(ByVal id As Integer) As String
        Dim s As String
        ' Any exception from the lookup yields "不明" instead of propagating. GetRegionName has no
        ' such guard.
        Try
            Dim hos As ProfileRecord = GameData.Index.GetShipType(id)
            s = hos.Name
        Catch ex As Exception
            s = "不明"
        End Try
        Return s
    End Function
    ''' <summary>
    ''' 部位名
    ''' </summary>
    Public Function GetRegionName(ByVal id As Integer) As String
        Dim s As String = ""
        Dim bui As Territory = GameData.Index.GetCannon(id)
        s = bui.Name
        Return s
    End Function
    Public Function GetRegions() As ArrayList
        Dim buiList As Collection = GameData.Index.GetCannons
        Dim l As New ArrayList
        For Each bui As Territory In buiList
            With bui '//部位リスト
                Dim c As New Row(4)
                c.SetCell(0, 0)
                c.SetCell(1, .Name)
                c.SetCell(2, .Price)
                c.SetCell(3, .Power)
                c.SetCell(4, .Id)

                l.Add(c)
            End With
        Next
        Return l
    End Function
    ''' <summary>
    ''' 名前リスト
    ''' </summary>
    Public Function GetUnitNames(ByVal cid As Integer) As Row
        ' Fills columns 0, 1 and 2, in list order, with the names of units in group cid.
        ' InitializeSquad gives each group three units.
        Dim l As New Row(2)
        Dim c As Integer = 0
        For Each k As UnitSlot In Me.unitList
            With k
                If .GroupId = cid Then
                    l.SetCell(c, Me.GetCityName(.ProfileId))
                    c += 1
                End If
            End With
        Next
        Return l
    End Function
    ''' <summary>
    ''' HP
    ''' </summary>
    Public Function GetUnitRows(ByVal cid As Integer) As ArrayList
        Dim l As New ArrayList
        For Each k As UnitSlot In Me.unitList
            With k
                If .GroupId = cid Then
                    Dim g As ProfileRecord = GameData.Index.GetShipType(.ProfileId)
                    Dim c As New Row(9)
                    c.SetCell(0, 0)
                    c.SetCell(1, g.Name)
                    c.SetCell(2, g.Price)
                    ' The level column turns red when the current level is below it.
                    If GameData.Text.Money < g.Price Then
                        c.SetColor(2, "ff0000")
                    End If
                    c.SetCell(3, g.MaxDurability)
                    c.SetCell(4, g.MaxCannons)
                    c.SetCell(5, g.RequiredCrew)
                    c.SetCell(6, g.Speed)
                    c.SetCell(7, g.Handling)
                    c.SetCell(8, g.MaxRooms)
                    c.SetCell(9, g.Id)
                    l.Add(c)
                End If
            End With
        Next
        Return l
    End Function

    ''' <summary>
    ''' After this, with SkillId at 0, CalculateUpkeep and CalculateProduction return 0 and
    ''' RecalculateLimit changes nothing.
    ''' </summary>
    Public Sub ResetConfig()
        With Me.config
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
    Public Function GetConfig() As PlayerStats
        Dim e As PlayerStats = Me.config
        Return e
    End Function
    Public Sub SetConfig(ByVal qd As PlayerStats)
        Me.config = qd
    End Sub
    ''' <summary>
    ''' 所持金の計算
    ''' </summary>
    Public Function CalculateUpkeep() As Integer
        ' Upkeep is half of Price, rounded down by integer division, plus the territory
        ' Multiplier times Cannons when EffectKind is set. For example, Price 15, Multiplier 4 and
        ' Cannons 2 give 7 + 8 = 15.
        Dim euro As Integer = 0
        If Me.config.ShipTypeId > 0 Then
            Dim myo As ProfileRecord
            Dim hin As Territory
            With Me.config
                myo = GameData.Index.GetShipType(.ShipTypeId)
                euro = myo.Price \ 2
                If .CannonId > 0 Then
                    hin = GameData.Index.GetCannon(.CannonId)
                    euro += hin.Price * .Cannons
                End If
            End With

        End If
        Return euro
    End Function
    ''' <summary>
    ''' HP（数値）
    ''' </summary>
    Public Function CalculateProduction() As Integer
        ' Production is TargetRange times CargoPerRoom of the SkillId profile, or 0 when SkillId is 0. For
        ' example, a new game's TargetRange of 3 with CargoPerRoom of 5 gives 15.
        Dim hp As Integer
        If Me.config.ShipTypeId > 0 Then
            Dim myo As ProfileRecord
            myo = GameData.Index.GetShipType(Me.config.ShipTypeId)
            hp = Me.config.CargoRooms * myo.CargoPerRoom
        Else
            hp = 0
        End If
        Return hp
    End Function

    ''' <summary>
    ''' 新しいクエストデータ
    ''' </summary>
    Public Sub InitializeSquad(ByVal cid As Integer, ByVal pass As String)
        '//初期化
        Me.ClearAll()
        'クエストデータの生成
        Me.config = New PlayerStats("王国見聞録")
        ' These starting values are the same for every new game, whatever cid is.
        With Me.config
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
            .ShipName = pass
        End With

        '冒険者データの生成
        If cid = 0 Then
            '//選択なし　初期冒険者を登録
            Dim cardList As Collection = GameData.Index.GetIslands
            ' When cid is 0, each extended record gives three units, taken from SmallShipTypeId, MediumShipTypeId and
            ' LargeShipTypeId and grouped by the record id.
            For Each card As ExtendedRecord In cardList
                With card
                    ' The three slots share one "ID" string, which does no harm because
                    ' unitList.Add is given no key.
                    Dim c As New UnitSlot("ID" & .Id)
                    c.GroupId = .Id
                    c.ProfileId = .SmallShipTypeId
                    Me.unitList.Add(c)
                    c = Nothing
                    c = New UnitSlot("ID" & .Id)
                    c.GroupId = .Id
                    c.ProfileId = .MediumShipTypeId
                    Me.unitList.Add(c)
                    c = Nothing
                    c = New UnitSlot("ID" & .Id)
                    c.GroupId = .Id
                    c.ProfileId = .LargeShipTypeId
                    Me.unitList.Add(c)
                    c = Nothing

                End With
            Next
        Else
            ' Any other cid is passed to Calc.RandomSeeds as its last argument. Each group from 1
            ' to 20 then gets one unit from each of three picks made over 1–8, 9–16 and 17–24.
            ' Each pick must return at least 20 values, since index i - 1 runs up to 19.
            Dim id1() As Integer = Calc.RandomInts(3, 1, 10000000, cid)
            Dim id1_1() As Integer = Calc.RandomSpread(20, 1, 8, id1(0))
            Dim id1_2() As Integer = Calc.RandomSpread(20, 9, 16, id1(1))
            Dim id1_3() As Integer = Calc.RandomSpread(20, 17, 24, id1(2))

            For i As Integer = 1 To 20
                Dim c As New UnitSlot("ID" & i)
                c.GroupId = i
                c.ProfileId = id1_1(i - 1)
                Me.unitList.Add(c)
                c = Nothing
                c = New UnitSlot("ID" & i)
                c.GroupId = i
                c.ProfileId = id1_2(i - 1)
                Me.unitList.Add(c)
                c = Nothing
                c = New UnitSlot("ID" & i)
                c.GroupId = i
                c.ProfileId = id1_3(i - 1)
                Me.unitList.Add(c)
                c = Nothing
            Next
        End If
    End Sub
End Class
