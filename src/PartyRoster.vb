''' <summary>船長と船員の名簿</summary>
Public Class PartyRoster
    ''' <summary>船員の能力</summary>
    Private stats As New Collection
    ''' <summary>船員のスキル習得状況</summary>
    Private skills As New Collection
    ''' <summary>船員の加入状況</summary>
    Private crew As New Collection
    ''' <summary>特技</summary>
    Private perks As New Collection

    ''' <summary>船長</summary>
    Private captain As StatBlock
    ''' <summary>船長の習得スキル</summary>
    Private captainSkills() As Counter
    ''' <summary>船長の経験値</summary>
    Private captainEntry As CrewEntry

    Private Const MaxPartySize As Integer = 11
    Private Const MaxReserveSize As Integer = 5

    ''' <summary>役職</summary>
    Public Enum ShipRole
        ''' <summary>副官</summary>
        Deputy = 1
        ''' <summary>参謀</summary>
        Strategist
        ''' <summary>測量士</summary>
        Surveyor
        ''' <summary>砲撃手</summary>
        Gunner
        ''' <summary>見張り</summary>
        Lookout
        ''' <summary>操舵手</summary>
        Helmsman
        ''' <summary>切込隊長</summary>
        Swordsman
        ''' <summary>料理長</summary>
        Cook
        ''' <summary>船大工</summary>
        Shipwright
        ''' <summary>船医</summary>
        Doctor
    End Enum

    Public Enum ResourceKind
        Base = 0
        Primary
        Secondary
        Tertiary
    End Enum

    ''' <summary>特技</summary>
    Public Enum CombatPerk
        ''' <summary>精神統一</summary>
        Focus = 1
        ''' <summary>無詠唱</summary>
        Silentcast
        ''' <summary>魔法ブースト</summary>
        MagicBoost
        ''' <summary>高速ダンス</summary>
        QuickDance
        ''' <summary>リジェネ</summary>
        Regen
        ''' <summary>見切る</summary>
        Dodge
        ''' <summary>見よう見真似</summary>
        Mimic
        ''' <summary>観察眼</summary>
        Observe
    End Enum

    ''' <summary>性格</summary>
    Public Enum Trait
        Glutton = 1
        LightEater
        Carnivore
        Vegetarian
        Strong
        Lucky
        Unlucky
        Sturdy
        Frail
        Swift
        Lonely
        Gambler
        LikesMen
        LikesWomen
        Practical
        KeenEyed
        Nearsighted
        Talkative
        Meticulous
        MindsEye
        BattleMad
        Domestic
        Dexterous
        SpatialSense
        Concentration
        Erudite
        Expert
    End Enum

    Public Sub New()
        ReDim Me.captainSkills(1)
    End Sub

    ''' <summary>船長, 船員の情報を初期化</summary>
    Private Sub ClearAll()
        Me.stats.Clear()
        Me.skills.Clear()
        Me.crew.Clear()
        Me.perks.Clear()
        Me.captain = Nothing
        Me.captainSkills(0) = Nothing
        Me.captainSkills(1) = Nothing
        Me.captainEntry = Nothing

    End Sub

    ''' <summary>
    ''' 名簿の情報を格納
    ''' </summary>
    ''' <param name="str">名簿の情報を格納したstring
    ''' "船長/船長の経験値/習得スキル1/習得スキル2/船員/スキル/加入状況/特技"
    ''' </param>
    Public Sub ParseRoster(ByVal str As String)
        Dim strGet As String = str
        Dim strs() As String = strGet.Split("/"c) '船長/船長の経験値/習得スキル/船員/スキル/加入状況/特技を取得
        Dim strBy() As String
        Dim prt As PerkEntry
        Dim emp As StatBlock
        Dim flt As CrewEntry
        Dim rsv As LearnedSkill
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer
        Call Me.ClearAll()
        '-船長情報
        Me.captain = New StatBlock(GameData.Text.PlayerName, strs(0))
        '-船長の経験値
        Me.captainEntry = New CrewEntry(GameData.Text.PlayerName, strs(1))
        '-船長の習得スキル
        Me.captainSkills(0) = New Counter(GameData.Text.PlayerName, CInt(strs(2)), "")
        Me.captainSkills(1) = New Counter(GameData.Text.PlayerName, CInt(strs(3)), "")
        '-船員情報
        strBy = strs(4).Split(":"c)
        For i = 0 To strBy.Length - 1
            If strBy(i) <> "" Then
                emp = New StatBlock("", strBy(i))
                Me.stats.Add(emp, "ID" & emp.Slot1,)
            End If
        Next
        '-スキル情報
        strBy = strs(5).Split(":"c)
        For j = 0 To strBy.Length - 1
            If strBy(j) <> "" Then
                rsv = New LearnedSkill("", strBy(j))
                Me.skills.Add(rsv)
            End If
        Next
        '-加入状況
        strBy = strs(6).Split(":"c)
        For k = 0 To strBy.Length - 1
            If strBy(k) <> "" Then
                flt = New CrewEntry("", strBy(k))
                Me.crew.Add(flt, "ID" & flt.CrewId)
            End If
        Next
        '-特技情報
        If strs.Length >= 8 Then
            If strs(7) <> "" Then
                strBy = strs(7).Split(":"c)
                For m = 0 To strBy.Length - 1
                    If strBy(m) <> "" Then
                        prt = New PerkEntry("", strBy(m))
                        Me.perks.Add(prt)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' 船長, 船員の情報を[/]で区切った文字列で返す
    ''' </summary>
    ''' <returns>名簿の文字列</returns>
    Public Function ToSaveString() As String
        Dim str(7) As String '名簿の情報を格納する
        str(0) = Me.captain.Serialize()   '船長情報
        str(1) = Me.captainEntry.Serialize()   '船長の経験値
        str(2) = Me.captainSkills(0).GetValue() '習得スキル1
        str(3) = Me.captainSkills(1).GetValue() '習得スキル2
        Dim str2 As String
        For Each emp As StatBlock In Me.stats '船員情報
            str(4) += emp.Serialize() & ":"
        Next
        str(4) = Calc.TrimLastChar(str(4))
        Dim rsv As LearnedSkill         'スキル情報
        For Each rsv In Me.skills
            str(5) = str(5) & rsv.Serialize() & ":"
        Next
        str(5) = Calc.TrimLastChar(str(5))
        Dim flt As CrewEntry         '加入状況
        For Each flt In Me.crew
            str(6) = str(6) & flt.Serialize() & ":"
        Next
        str(6) = Calc.TrimLastChar(str(6))
        Dim prt As PerkEntry         '特技情報
        For Each prt In Me.perks
            str(7) = str(7) & prt.Serialize() & ":"
        Next
        str(7) = Calc.TrimLastChar(str(7))
        str2 = String.Join("/", str) '各部分を"/"で結合する
        Return str2
    End Function

    ''' <summary>役職を解除し、同行中の船員を離脱させる</summary>
    Public Sub EndCrewMission()
        Dim flt As CrewEntry
        For Each flt In Me.crew
            With flt
                If .Role > 0 Then
                    .Role = 0
                End If
                If .Joined = True Then
                    .Joined = False
                    GameData.Player.ClearOwner(.CrewId)
                End If
            End With
        Next
    End Sub

    ''' <summary>経験値ゲージを返す(最大レベルなら100)</summary>
    ''' <param name="num">100:船長 / その他:キャラクターID</param>
    Public Function GetMemberState(ByVal num As Integer) As Integer
        Dim rtn As Integer = Nothing
        If num = 100 Then
            rtn = Me.captainEntry.Experience
            If Me.captain.Slot15 = 99 Then
                rtn = 100
            End If
            Return rtn
        End If
        Dim flt As CrewEntry
        For Each flt In Me.crew
            With flt       '加入状況
                If .CrewId = num Then
                    rtn = .Experience
                    Dim e As StatBlock = Me.stats.Item("ID" & .CrewId)
                    If e.Slot15 = 99 Then
                        rtn = 100
                    End If
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>船長と同行中の船員に経験値を与え、結果の文を返す</summary>
    Public Function GetExperienceText() As String
        Dim rtn As String = ""
        Dim i As Integer = 2 + (10 - GameData.Text.PlayType * 2)
        rtn = Me.GainExperience(100, i)
        Dim bonus As Integer = Nothing
        Dim f As CrewEntry
        For Each f In Me.crew
            With f
                If .Joined = True Then
                    If .Role > 0 Then
                        bonus = Calc.RandomBetween(1, 3)
                    Else
                        bonus = 0
                    End If
                    rtn = Calc.AppendLine(rtn, Me.GainExperience(.CrewId, i + bonus))
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>船長と仲間にできる船員の情報を取得</summary>
    ''' <returns></returns>
    Public Function BuildPartyRows() As ArrayList
        Dim rtn As New ArrayList
        Dim cls As Row
        '-船長情報
        cls = New Row(13)
        Dim e As StatBlock = Me.captain
        cls.SetCell(0, GameData.Text.PlayerName)
        cls.SetCell(1, GameData.Index.GetJob(e.Slot2).Name)
        cls.SetCell(2, "男")
        cls.SetCell(3, "0")
        cls.SetCell(4, e.Slot15)
        cls.SetCell(5, e.Slot5)
        cls.SetCell(6, e.Slot6)
        cls.SetCell(7, e.Slot7)
        cls.SetCell(8, e.Slot8)
        cls.SetCell(9, e.Slot9)
        cls.SetCell(10, e.Slot10)
        cls.SetCell(11, "ロンデール王国")
        cls.SetCell(12, "○")
        cls.SetCell(13, 100)
        rtn.Add(cls)
        '-仲間にできる船員情報
        Dim flt As CrewEntry
        Dim emp As StatBlock
        Dim prt As IslandRecord
        For Each flt In Me.crew
            Dim f As CrewEntry = flt
            If f.Recruitable = True Then
                emp = Me.stats.Item("ID" & f.CrewId)
                prt = GameData.Index.GetCrewProfile(f.CrewId)
                Dim riu As StatBlock3
                riu = GameData.Index.GetJob(emp.Slot2)
                cls = New Row(13)
                cls.SetCell(0, prt.Name)
                cls.SetCell(1, riu.Name)
                cls.SetCell(2, Me.GetGenderName(prt.Gender))
                cls.SetCell(3, emp.Slot14)
                cls.SetCell(4, emp.Slot15)
                cls.SetCell(5, emp.Slot5)
                cls.SetCell(6, emp.Slot6)
                cls.SetCell(7, emp.Slot7)
                cls.SetCell(8, emp.Slot8)
                cls.SetCell(9, emp.Slot9)
                cls.SetCell(10, emp.Slot10)
                cls.SetCell(11, GameData.Master.GetIslandName(emp.Slot13))
                If f.Joined = True Then
                    cls.SetCell(12, "○")
                Else
                    cls.SetCell(12, "×")
                End If
                cls.SetCell(13, f.CrewId)
                rtn.Add(cls)
            End If
        Next
        Return rtn
    End Function

    ''' <summary>性格を文字に変換する</summary>
    Public Function GetTraitName(ByVal num As Trait) As String
        Dim rtn As String = ""
        Select Case num
            Case Trait.Glutton
                rtn = "大食い"
            Case Trait.LightEater
                rtn = "小食"
            Case Trait.Carnivore
                rtn = "肉食"
            Case Trait.Vegetarian
                rtn = "菜食"
            Case Trait.Strong
                rtn = "力持ち"
            Case Trait.Lucky
                rtn = "強運"
            Case Trait.Unlucky
                rtn = "不運"
            Case Trait.Sturdy
                rtn = "頑丈"
            Case Trait.Frail
                rtn = "貧弱"
            Case Trait.Swift
                rtn = "すばやい"
            Case Trait.Lonely
                rtn = "寂しがり"
            Case Trait.Gambler
                rtn = "博打打ち"
            Case Trait.LikesMen
                rtn = "男好き"
            Case Trait.LikesWomen
                rtn = "女好き"
            Case Trait.Practical
                rtn = "実践派"
            Case Trait.KeenEyed
                rtn = "目が良い"
            Case Trait.Nearsighted
                rtn = "目が悪い"
            Case Trait.Talkative
                rtn = "饒舌"
            Case Trait.Meticulous
                rtn = "几帳面"
            Case Trait.MindsEye
                rtn = "心眼"
            Case Trait.BattleMad
                rtn = "戦闘狂"
            Case Trait.Domestic
                rtn = "家庭的"
            Case Trait.Dexterous
                rtn = "器用"
            Case Trait.SpatialSense
                rtn = "空間認識"
            Case Trait.Concentration
                rtn = "精神集中"
            Case Trait.Erudite
                rtn = "博識"
            Case Trait.Expert
                rtn = "腕利き"
            Case Else
                rtn = ""
        End Select
        Return rtn
    End Function

    ''' <summary>特技の一覧</summary>
    Public Function GetPerkRows(ByVal ownerId As Integer) As ArrayList
        Dim rtn As New ArrayList
        Dim cls As Row
        Dim prv As PerkEntry
        For Each prv In Me.perks
            Dim rsv As PerkEntry = prv
            If rsv.OwnerId = ownerId Then
                cls = New Row(0)
                cls.SetCell(0, Me.GetPerkName(rsv.Perk))
                rtn.Add(cls)
            End If
        Next
        Return rtn
    End Function

    ''' <summary>キャラクターの説明を返す</summary>
    ''' <param name="charaID">100:船長 / その他:キャラクターID</param>
    Public Function GetSailorName(ByVal charaID As Integer) As String
        Dim rtn As String = ""
        If charaID = 100 Then
            rtn = "プレイヤー"
        Else
            Dim emp As StatBlock = Me.stats.Item("ID" & charaID)
            Dim prv As StatBlock3 = GameData.Index.GetJob(emp.Slot2)
            rtn = prv.ImageKey
        End If
        Return rtn
    End Function

    ''' <summary>キャラクターの種族名を返す</summary>
    ''' <param name="charaId">100:船長 / その他:キャラクターID</param>
    Public Function GetSailorDisplayName(ByVal charaId As Integer, Optional ByVal shortName As Boolean = False) As String
        Dim rtn As String = ""
        If charaId = 100 Then
            If shortName = False Then
                Dim prd As StatBlock3 = GameData.Index.GetJob(Me.captain.Slot2)
                rtn = prd.Name
            Else
                rtn = "プレイヤー"
            End If
            Return rtn
        End If
        Dim emp As StatBlock = Me.stats.Item("ID" & charaId)
        Dim plu As StatBlock3 = GameData.Index.GetJob(emp.Slot2)
        rtn = plu.Name
        Return rtn
    End Function

    ''' <summary>キャラクターIDの名前を返す</summary>
    Public Function GetBaseName(ByVal num As Integer) As String
        Dim rtn As String = ""
        If num = 100 Then
            rtn = GameData.Text.PlayerName
        Else
            Dim rsv As IslandRecord = GameData.Index.GetCrewProfile(num)
            rtn = rsv.Name
        End If
        Return rtn
    End Function

    ''' <summary>スキルを習得済みか調べる</summary>
    ''' <returns>習得済みならTrue</returns>
    Public Function HasLearnedSkill(ByVal typeNumber As Integer, ByVal memberNumber As Integer) As Boolean
        Dim rtn As Boolean = False
        If typeNumber = 100 Then
            Dim i As Integer = 0
            Do
                If Me.captainSkills(i).GetValue() = memberNumber Then
                    rtn = True
                    Exit Do
                End If
                i += 1
            Loop While i <= 1
        Else
            Dim rsv As LearnedSkill
            For Each rsv In Me.skills
                Dim f As LearnedSkill = rsv
                If f.OwnerId = typeNumber AndAlso f.SkillId = memberNumber Then
                    If f.Learned = True Then
                        rtn = True
                    End If
                    Exit For
                End If
            Next
        End If
        Return rtn
    End Function

    ''' <summary>指定番目の習得済みスキルIDを返す</summary>
    ''' <param name="ID">100:船長 / その他:キャラクターID</param>
    ''' <param name="num">何番目を探すのか</param>
    Public Function GetSkillLevelAt(ByVal ID As Integer, ByVal num As Integer) As Integer
        Dim rtn As Integer = 0
        If ID = 100 Then
            rtn = CInt(Me.captainSkills(num - 1).GetValue())
        Else
            Dim i As Integer = 1
            Dim rsv As LearnedSkill
            For Each rsv In Me.skills
                Dim f As LearnedSkill = rsv 'スキル情報
                If f.OwnerId = ID Then
                    If i = num Then
                        If f.Learned = True Then
                            rtn = f.SkillId
                        End If
                        Exit For
                    Else
                        i += 1
                    End If
                End If
            Next
        End If
        Return rtn
    End Function

    ''' <summary>スキル名を取得する</summary>
    ''' <param name="number">100:船長 / その他:キャラクターID</param>
    Public Sub GetSkillNames(ByVal number As Integer, ByRef horumonNM As String, ByRef HorumonNM2 As String)
        horumonNM = ""
        HorumonNM2 = ""
        Dim i As Integer
        '-船長
        If number = 100 Then
            For i = 0 To 1
                If Me.captainSkills(i).GetValue() > 0 Then
                    Dim rsv As Section12Record
                    rsv = GameData.Index.GetSkill(CInt(Me.captainSkills(i).GetValue()))
                    If horumonNM = "" Then
                        horumonNM = rsv.Name
                    Else
                        HorumonNM2 = rsv.Name
                    End If
                ElseIf horumonNM = "" Then
                    horumonNM = "未修得"
                Else
                    HorumonNM2 = "未修得"
                End If
            Next
            Return
        End If
        Dim rsv2 As LearnedSkill
        Dim rsv3 As Section12Record
        For Each rsv2 In Me.skills
            Dim rsv4 As LearnedSkill = rsv2
            If rsv4.OwnerId = number Then
                rsv3 = GameData.Index.GetSkill(rsv4.SkillId)
                If horumonNM = "" Then
                    horumonNM = rsv3.Name
                    If rsv4.Learned = True Then
                        horumonNM &= "(済)"
                    Else
                        horumonNM &= "(未)"
                    End If
                Else
                    HorumonNM2 = rsv3.Name
                    If rsv4.Learned = True Then
                        HorumonNM2 &= "(済)"
                    Else
                        HorumonNM2 &= "(未)"
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>スキル・特技の消費ポイントを取得する</summary>
    Public Function GetSkillPower(ByVal skillNUMBER As Integer) As Integer
        Dim rtn As Integer
        If skillNUMBER = 10000 Then
            rtn = 1
        Else
            If skillNUMBER > 1000 Then
                rtn = Me.GetPerkCost(skillNUMBER - 1000)
            Else
                Dim riu As Section12Record
                riu = GameData.Index.GetSkill(skillNUMBER)
                rtn = riu.Cost
            End If
        End If
        Return rtn
    End Function

    ''' <summary>戦闘回数を加算する</summary>
    ''' <param name="num">100:船長 / その他:キャラクターID</param>
    Public Sub IncrementBattleCount(ByVal num As Integer)
        If num = 100 Then
            With Me.captain
                .Slot11 += 1
            End With
        Else
            Dim emp As StatBlock
            For Each emp In Me.stats
                With emp
                    If .Slot1 = num Then
                        .Slot11 += 1
                        Exit Sub
                    End If
                End With
            Next
        End If
    End Sub

    ''' <summary>特技を覚える（ポイントは呼び出し側で支払い済み）</summary>
    ''' <param name="ID">キャラクターID</param>
    ''' <param name="perk">特技</param>
    Public Sub LearnPerk(ByVal ID As Integer, ByVal perk As CombatPerk)
        If Me.HasPerk(ID, perk) Then Exit Sub
        Dim prt As New PerkEntry("ID" & ID)
        prt.OwnerId = ID
        prt.Perk = perk
        Me.perks.Add(prt)
    End Sub

    ''' <summary>特技を持っているか知る</summary>
    ''' <param name="MoveValue">キャラクターID</param>
    Public Function HasPerk(ByVal MoveValue As Integer, ByVal HorumonID As CombatPerk) As Boolean
        Dim rtn As Boolean = False
        Dim rsv As PerkEntry
        For Each rsv In Me.perks
            With rsv
                If .OwnerId = MoveValue AndAlso .Perk = HorumonID Then
                    rtn = True
                    Exit For
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>特技の消費ポイントを返す</summary>
    ''' <param name="HorumonID"></param>
    Public Function GetPerkCost(ByVal HorumonID As CombatPerk) As Integer
        Dim rtn As Integer = 0
        Select Case HorumonID
            Case CombatPerk.Focus
                rtn = 4
            Case CombatPerk.Mimic
                rtn = 3
            Case CombatPerk.MagicBoost
                rtn = 6
            Case CombatPerk.Silentcast
                rtn = 6
            Case CombatPerk.Observe
                rtn = 3
            Case CombatPerk.QuickDance
                rtn = 4
            Case CombatPerk.Regen
                rtn = 5
            Case CombatPerk.Dodge
                rtn = 2
            Case Else
                rtn = 0
        End Select
        Return rtn
    End Function

    ''' <summary>特技の説明を取得する</summary>
    ''' <param name="HorumonID"></param>
    Public Function GetPerkDescription(ByVal HorumonID As CombatPerk) As String
        Dim rtn As String = ""
        Select Case HorumonID
            Case CombatPerk.Focus
                rtn = "攻撃が必ずあたる"
            Case CombatPerk.Mimic
                rtn = "戦闘での経験値アップ"
            Case CombatPerk.MagicBoost
                rtn = "魔法威力アップ"
            Case CombatPerk.Silentcast
                rtn = "準備なしで魔法発動"
            Case CombatPerk.Observe
                rtn = "会心発生確率アップ"
            Case CombatPerk.QuickDance
                rtn = "準備なしで舞、ダンス発動"
            Case CombatPerk.Regen
                rtn = "毎ターン体力５％回復"
            Case CombatPerk.Dodge
                rtn = "回避アップ"
            Case Else
                rtn = ""
        End Select
        Return rtn
    End Function

    ''' <summary>特技名を取得する</summary>
    ''' <param name="HorumonID"></param>
    Public Function GetPerkName(ByVal HorumonID As CombatPerk) As String
        Dim rtn As String = ""
        Select Case HorumonID
            Case CombatPerk.Focus
                rtn = "精神統一"
            Case CombatPerk.Mimic
                rtn = "見よう見真似"
            Case CombatPerk.MagicBoost
                rtn = "魔法ブースト"
            Case CombatPerk.Silentcast
                rtn = "無詠唱"
            Case CombatPerk.Observe
                rtn = "観察眼"
            Case CombatPerk.QuickDance
                rtn = "高速ダンス"
            Case CombatPerk.Regen
                rtn = "リジェネ"
            Case CombatPerk.Dodge
                rtn = "見切る"
            Case Else
                rtn = ""
        End Select
        Return rtn
    End Function

    ''' <summary>効果の種類を文字にする</summary>
    ''' <param name="kouka"></param>
    Public Function GetEffectName(ByVal kouka As Integer) As String
        Dim rtn As String = ""
        Select Case kouka
            Case 1
                rtn = "攻撃"
            Case 2
                rtn = "防御"
            Case 3
                rtn = "速度"
            Case 4
                rtn = "命中"
            Case 5
                rtn = "回避"
            Case 6
                rtn = "魔防"
            Case 7
                rtn = "クリティカル"
            Case 8
                rtn = "ダメージ"
            Case 9
                rtn = "通常攻撃無効"
            Case 10
                rtn = "体力20％消費しSP1回復"
            Case 11
                rtn = "獣･獣人特効"
            Case 12
                rtn = "悪魔、亡霊、ゾンビ、骸骨に特効"
            Case 13
                rtn = "両棲、蛇特効"
            Case 14
                rtn = "植物、無機特効"
            Case 15
                rtn = "悪魔、亡霊、ゾンビ、骸骨に特効"
            Case 16
                rtn = "一撃必殺"
            Case 17
                rtn = ""
        End Select
        Return rtn
    End Function

    ''' <summary>魔法, スキルの内容を文字化する</summary>
    ''' <param name="skill">技能</param>
    Private Function DescribeSkill(ByVal skill As Section12Record) As String
        Dim rtn As String = ""
        Dim skn As Collection = GameData.Index.GetSkillEffects()
        Dim sk2 As Section12Record = skill

        '-タイプ
        Select Case sk2.Category
            Case 0
                If sk2.Group = 9 Then
                    rtn = sk2.Name & "する"
                ElseIf sk2.Ranged = 0 Then
                    rtn = "近距離攻撃技。"
                Else
                    rtn = "遠距離攻撃技。"
                End If
            Case 1
                rtn = "火属性魔法。"
            Case 2
                rtn = "水属性魔法。"
            Case 3
                rtn = "風属性魔法。"
            Case 4
                rtn = "土属性魔法。"
            Case 5
                rtn = "回復。"
            Case 6
                rtn = "補助技。"
        End Select

        '-消費sp
        If sk2.SpCost > 0 Then
            rtn &= "消費SP" & sk2.SpCost & "。"
        End If

        '-効果範囲

        If sk2.Group = 9 Then

        ElseIf sk2.TargetSide = 0 Then
            rtn += "対象:自分"
        ElseIf sk2.TargetSide = 1 Then
            If sk2.TargetRange = 0 Then
                rtn += "対象:味方単体"
            ElseIf sk2.TargetRange = 1 Then
                rtn += "対象:味方全体"
            End If
        Else
            If sk2.TargetRange = 0 Then
                If sk2.Ranged = 0 Then
                    rtn += "対象:敵単体"
                Else
                    rtn += "対象:敵単体"
                End If
            ElseIf sk2.TargetRange = 1 Then
                If sk2.Ranged = 0 Then
                    rtn += "対象:敵全体"
                Else
                    rtn += "対象:敵全体"
                End If
            ElseIf sk2.TargetRange = 2 Then
                rtn += "対象:敵前列"
            Else
                If sk2.Ranged = 0 Then
                    rtn += "対象:敵前後列"
                Else
                    rtn += "対象:敵前後列"
                End If
            End If
        End If

        sk2 = Nothing

        Return rtn
    End Function

    ''' <summary>指定したスキルIDの効果を返す</summary>
    ''' <param name="WazaID"></param>
    Public Function GetSkillEffects(ByVal WazaID As Integer) As Collection
        Dim rtn As New Collection
        Dim effects As Collection
        effects = GameData.Index.GetSkillEffects()
        Dim es As StatsRecord
        For Each es In effects
            With es
                If .SkillId = WazaID Then
                    rtn.Add(es,,,)
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>習得できるスキル・特技の一覧を返す</summary>
    ''' <param name="number">100:船長 / その他:キャラクターID</param>
    ''' <returns>スキル・特技の情報</returns>
    Public Function BuildSkillRows(ByVal number As Integer) As ArrayList
        Dim rtn As New ArrayList
        Dim cls As Row
        Dim slw As Collection
        Dim skn As Section12Record
        Dim f As Boolean
        Dim l As Integer
        Dim skr As Section12Record
        Dim i As Integer
        Dim t As CombatPerk
        Dim j As Integer
        Dim slw2 As LearnedSkill
        Dim slw3 As LearnedSkill
        Dim slw4 As Section12Record
        Dim slw5 As LearnedSkill
        Dim slw6 As LearnedSkill
        '-船長
        If number = 100 Then
            If Me.captainSkills(0).GetValue() = 0 OrElse Me.captainSkills(1).GetValue() = 0 Then
                slw = GameData.Index.GetSkills()
                For Each skn In slw
                    skr = skn
                    If skr.Group = Me.captain.Slot2 Then
                        f = False
                        For l = 0 To 1
                            If Me.captainSkills(l).GetValue() = skr.Id Then
                                f = True
                                Exit For
                            End If
                        Next
                        If Me.captain.Slot2 = 22 And Not f Then
                            If Me.captainSkills(0).GetValue() = 0 Then
                                If skr.Level = 30 Then
                                    f = True
                                End If
                            Else
                                Dim rsa As Section12Record = GameData.Index.GetSkill(CInt(Me.captainSkills(0).GetValue()))
                                If skr.Category <> rsa.Category Then
                                    f = True
                                End If
                            End If
                        End If
                        '-
                        If Not f Then
                            cls = New Row(4)
                            cls.SetCell(0, 0)
                            cls.SetCell(1, skr.Name)
                            cls.SetCell(2, skr.Cost)
                            If GameData.Player.GetSecretBooks() < skr.Cost Then
                                cls.SetColor(2, "ff0000")
                            End If
                            cls.SetCell(3, Me.DescribeSkill(skn))
                            cls.SetCell(4, skr.Id)
                            rtn.Add(cls)
                        End If
                    End If
                Next
            End If
        Else
            For Each slw2 In Me.skills
                slw5 = slw2
                If slw5.OwnerId = number AndAlso slw5.Learned = False Then
                    slw4 = GameData.Index.GetSkill(slw5.SkillId)
                    cls = New Row(4)
                    cls.SetCell(0, 0)
                    cls.SetCell(1, slw4.Name)
                    cls.SetCell(2, slw4.Cost)
                    If slw4.Cost > GameData.Player.GetSecretBooks() Then
                        cls.SetColor(2, "ff0000")
                    End If
                    cls.SetCell(3, Me.DescribeSkill(slw4))
                    cls.SetCell(4, slw4.Id)
                    rtn.Add(cls)
                End If
            Next
        End If
        '-特技
        For i = 1 To 8
            t = i
            If Not Me.HasPerk(number, t) Then
                f = False
                t = i
                Select Case t
                    Case CombatPerk.Silentcast, CombatPerk.MagicBoost
                        If number = 100 Then
                            For j = 0 To 1
                                If Me.captainSkills(j).GetValue() > 0 Then
                                    Dim riu As Section12Record = GameData.Index.GetSkill(CInt(Me.captainSkills(j).GetValue()))
                                    If riu.ChargeTurns > 0 Then
                                        f = True
                                    End If
                                End If
                            Next
                        Else
                            For Each slw2 In Me.skills
                                slw5 = slw2
                                If slw5.OwnerId = number AndAlso slw5.Learned = True Then
                                    Dim rsa As Section12Record = GameData.Index.GetSkill(slw5.SkillId)
                                    If rsa.ChargeTurns > 0 AndAlso rsa.Group <> 24 AndAlso rsa.Group <> 25 Then
                                        f = True
                                    End If
                                End If
                            Next
                        End If
                    Case CombatPerk.QuickDance
                        For Each slw3 In Me.skills
                            slw6 = slw3
                            If slw6.OwnerId = number AndAlso slw6.Learned = True Then
                                Dim rsa As Section12Record = GameData.Index.GetSkill(slw6.SkillId)
                                If rsa.ChargeTurns > 0 Then
                                    If rsa.Group = 24 OrElse rsa.Group = 25 Then
                                        f = True
                                    End If
                                End If
                            End If
                        Next
                    Case Else
                        f = True
                End Select
                If f Then
                    cls = New Row(4)
                    cls.SetCell(0, 0)
                    cls.SetCell(1, Me.GetPerkName(t))
                    cls.SetCell(2, Me.GetPerkCost(t))
                    If GameData.Player.GetSecretBooks() < Me.GetPerkCost(t) Then
                        cls.SetColor(2, "ff0000")
                    End If
                    cls.SetCell(3, Me.GetPerkDescription(t))
                    cls.SetCell(4, 1000 + i)
                    rtn.Add(cls)
                End If
            End If
        Next
        cls = New Row(4)
        With cls
            .SetCell(0, 0)
            .SetCell(1, "")
            .SetCell(2, 1)
            If GameData.Player.GetSecretBooks() = 0 Then
                .SetColor(2, "ff0000")
            End If
            .SetCell(3, "")
            .SetCell(4, 10000)
        End With
        rtn.Add(cls)
        Return rtn
    End Function

    ''' <summary>役職の適性と効果の内容を返す</summary>
    ''' <param name="n">役職</param>
    ''' <returns>指定した役職の内容</returns>
    Public Function GetAptitudeDescription(ByVal n As ShipRole) As String
        Dim rtn As String = ""
        Select Case n
            Case ShipRole.Deputy '副官[精神+魅力]
                rtn = "適性(精神+魅力)　船員の不満を抑える"
            Case ShipRole.Gunner '砲撃手[筋力+精神]
                rtn = "適性(筋力+精神)　海戦で砲撃の威力に影響"
            Case ShipRole.Cook '料理長[体力+魅力]
                rtn = "適性(体力+魅力)　食料の消費を抑える"
            Case ShipRole.Swordsman '切込隊長[筋力+敏捷]
                rtn = "適性(筋力+敏捷)　海戦で白兵の威力に影響"
            Case ShipRole.Strategist '参謀[知力+魅力]
                rtn = "適性(知力+魅力)　海戦で計略の成功率に影響"
            Case ShipRole.Doctor    '船医[知力+精神]
                rtn = "適性(知力+精神)　航海、海戦で怪我人が回復する"
            Case ShipRole.Helmsman    '操舵手[体力+敏捷]
                rtn = "適性(体力+敏捷)　航行速度に影響、海戦で旋回に影響"
            Case ShipRole.Shipwright    '船大工[筋力+知力]
                rtn = "適性(筋力+知力)　航海、海戦で船の耐久を回復する"
            Case ShipRole.Surveyor    '測量士[敏捷+知力]
                rtn = "適性(敏捷+知力)　航行速度に影響"
            Case ShipRole.Lookout  '見張り[体力+精神]
                rtn = "適性(体力+精神)　大波や怪物との遭遇率に影響"
            Case Else
                rtn = "なし"
        End Select
        Return rtn
    End Function

    ''' <summary>役職名を返す</summary>
    ''' <param name="n">役職</param>
    ''' <returns>役職名</returns>
    Public Function GetRoleName(ByVal n As ShipRole) As String
        Dim rtn As String = ""
        Select Case n
            Case ShipRole.Deputy
                rtn = "副官"
            Case ShipRole.Gunner
                rtn = "砲撃手"
            Case ShipRole.Cook
                rtn = "料理長"
            Case ShipRole.Swordsman
                rtn = "切込隊長"
            Case ShipRole.Strategist
                rtn = "参謀"
            Case ShipRole.Doctor
                rtn = "船医"
            Case ShipRole.Helmsman
                rtn = "操舵手"
            Case ShipRole.Shipwright
                rtn = "船大工"
            Case ShipRole.Surveyor
                rtn = "測量士"
            Case ShipRole.Lookout
                rtn = "見張り"
            Case Else
                rtn = "なし"
        End Select
        Return rtn
    End Function

    ''' <summary>役職に就いている船員の名前を返す</summary>
    ''' <param name="n">役職</param>
    ''' <returns>船員の名前</returns>
    Public Function GetRoleHolderName(ByVal n As ShipRole) As String
        Dim rtn As String = "なし"
        Dim flt As CrewEntry
        For Each flt In Me.crew
            Dim f As CrewEntry = flt
            Dim rsv As IslandRecord
            If f.Role = n Then
                rsv = GameData.Index.GetCrewProfile(f.CrewId)
                rtn = rsv.Name
                Exit For
            End If
        Next
        Return rtn
    End Function

    ''' <summary>役職の効果値を算出する</summary>
    ''' <param name="ID">キャラクターID</param>
    ''' <param name="numb">役職</param>
    Public Function CalculateRoleBonus(ByVal ID As Integer, ByVal numb As ShipRole) As Integer
        Dim rtn As Integer = 0
        Dim emp As StatBlock
        Dim j As Double
        Dim ST1 As StatBlock.SlotKey
        Dim ST2 As StatBlock.SlotKey
        Select Case numb
            Case ShipRole.Deputy
                ST1 = StatBlock.SlotKey.Key9
                ST2 = StatBlock.SlotKey.Key10
            Case ShipRole.Gunner
                ST1 = StatBlock.SlotKey.Key6
                ST2 = StatBlock.SlotKey.Key9
            Case ShipRole.Cook
                ST1 = StatBlock.SlotKey.Key5
                ST2 = StatBlock.SlotKey.Key10
            Case ShipRole.Swordsman
                ST1 = StatBlock.SlotKey.Key6
                ST2 = StatBlock.SlotKey.Key7
            Case ShipRole.Strategist
                ST1 = StatBlock.SlotKey.Key8
                ST2 = StatBlock.SlotKey.Key10
            Case ShipRole.Doctor
                ST1 = StatBlock.SlotKey.Key8
                ST2 = StatBlock.SlotKey.Key9
            Case ShipRole.Helmsman
                ST1 = StatBlock.SlotKey.Key5
                ST2 = StatBlock.SlotKey.Key7
            Case ShipRole.Shipwright
                ST1 = StatBlock.SlotKey.Key6
                ST2 = StatBlock.SlotKey.Key8
            Case ShipRole.Surveyor
                ST1 = StatBlock.SlotKey.Key7
                ST2 = StatBlock.SlotKey.Key8
            Case ShipRole.Lookout
                ST1 = StatBlock.SlotKey.Key5
                ST2 = StatBlock.SlotKey.Key9
        End Select
        Dim rbn(1) As Integer
        j = 1.5
        emp = Me.stats.Item("ID" & ID)
        With emp
            rbn(0) = .GetSlotValue(ST1)
            rbn(1) = .GetSlotValue(ST2)
            If ST1 = StatBlock.SlotKey.Key5 Then
                rbn(0) = rbn(0) \ 4
            End If
            rbn(0) += rbn(1)
            If numb = ShipRole.Cook AndAlso .Slot18 = Trait.Domestic Then
                rbn(0) = rbn(0) * j
            End If
            If numb = ShipRole.Deputy AndAlso .Slot18 = Trait.Talkative Then
                rbn(0) = rbn(0) * j
            End If
            If numb = ShipRole.Surveyor AndAlso .Slot18 = Trait.Meticulous Then
                rbn(0) = rbn(0) * j
            End If
            If numb = ShipRole.Strategist AndAlso .Slot18 = Trait.MindsEye Then
                rbn(0) = rbn(0) * j
            End If
            If numb = ShipRole.Swordsman AndAlso .Slot18 = Trait.BattleMad Then
                rbn(0) = rbn(0) * j
            End If
            If numb = ShipRole.Helmsman AndAlso .Slot18 = Trait.Dexterous Then
                rbn(0) = rbn(0) * j
            End If
            If numb = ShipRole.Gunner AndAlso .Slot18 = Trait.SpatialSense Then
                rbn(0) = rbn(0) * j
            End If
            If numb = ShipRole.Lookout AndAlso .Slot18 = Trait.Concentration Then
                rbn(0) = rbn(0) * j
            End If
            If numb = ShipRole.Doctor AndAlso .Slot18 = Trait.Erudite Then
                rbn(0) = rbn(0) * j
            End If
            If numb = ShipRole.Shipwright AndAlso .Slot18 = Trait.Expert Then
                rbn(0) = rbn(0) * j
            End If
        End With
        rtn = rbn(0) \ 2
        If rtn > 999 Then
            rtn = 999
        End If
        Return rtn
    End Function

    ''' <summary>役職の効果値を取得。担当者がいなければ5を返す</summary>
    ''' <param name="n">役職</param>
    ''' <returns>効果値</returns>
    Public Function GetRoleBonus(ByVal n As ShipRole) As Integer
        Dim rtn As Integer = 5
        Dim flt As CrewEntry
        Dim n2 As ShipRole
        For Each flt In Me.crew
            Dim f As CrewEntry = flt  '加入状況
            n2 = f.Role
            If n2 = n Then
                rtn = Me.CalculateRoleBonus(f.CrewId, n)
                Exit For
            End If
        Next
        Return rtn
    End Function

    ''' <summary>同行中の船員の役職適性を取得</summary>
    ''' <returns>船員の情報</returns>
    Public Function BuildRoleRows(ByVal pickup As ShipRole) As ArrayList
        Dim rtn As New ArrayList
        Dim cls As Row
        '
        Dim flt As CrewEntry
        Dim emp As StatBlock
        Dim prp As IslandRecord
        Dim comparer As RowComparer
        Dim keys As SortKeys
        '
        For Each flt In Me.crew '加入状況
            Dim f As CrewEntry = flt
            If f.Joined = True Then
                prp = GameData.Index.GetCrewProfile(f.CrewId)
                emp = Me.stats.Item("ID" & f.CrewId)
                cls = New Row(5)
                With cls
                    .SetCell(0, 0)
                    .SetCell(1, prp.Name)
                    .SetCell(2, Me.GetRoleName(f.Role))
                    .SetCell(3, Me.CalculateRoleBonus(f.CrewId, pickup))
                    .SetCell(4, Me.GetTraitName(emp.Slot18))
                    .SetCell(5, f.CrewId)
                End With
                rtn.Add(cls)
            End If
        Next
        If rtn.Count > 1 Then
            keys = New SortKeys()
            keys.AddKey(3)
            keys.AddKey(3)
            comparer = New RowComparer(keys)
            rtn.Sort(comparer)
        End If
        Return rtn
    End Function

    ''' <summary>指定した能力の数値</summary>
    ''' <param name="charaID">100:船長/その他:キャラクターID</param>
    ''' <param name="param">指定したい能力</param>
    Public Function GetStatValue(ByVal charaID As Integer, ByVal param As StatBlock.SlotKey) As Integer
        Dim rtn As Integer = 0
        If charaID = 100 Then
            rtn = Me.captain.GetSlotValue(param)
            Return rtn
        End If
        Dim emp As StatBlock
        For Each emp In Me.stats
            Dim e As StatBlock = emp
            If e.Slot1 = charaID Then
                rtn = e.GetSlotValue(param)
                Exit For
            End If
        Next
        Return rtn
    End Function

    ''' <summary>種族の値を返す</summary>
    ''' <param name="charaID">100:船長/その他:キャラクターID</param>
    ''' <param name="r">取得したい項目</param>
    Public Function GetResourceValue(ByVal charaID As Integer, ByVal r As ResourceKind) As Integer
        Dim rtn As Integer = 0
        Dim f As StatBlock3
        If charaID = 100 Then '船長
            f = GameData.Index.GetJob(captain.Slot2)
        Else
            Dim emp As StatBlock = stats.Item("ID" & charaID)
            f = GameData.Index.GetJob(emp.Slot2)
        End If
        Select Case r
            Case ResourceKind.Primary
                rtn = f.ArmorCategory
            Case ResourceKind.Secondary
                rtn = f.HelmetCategory
            Case ResourceKind.Tertiary
                rtn = f.ShieldCategory
            Case ResourceKind.Base
                rtn = f.WeaponCategory
        End Select
        Return rtn
    End Function

    ''' <summary>性別を返す</summary>
    ''' <param name="sei">1:男 2:女</param>
    Public Function GetGenderName(ByVal sei As Integer) As String
        Dim rtn As String = "男"
        If sei = 2 Then
            rtn = "女"
        End If
        Return rtn
    End Function

    ''' <summary>役職を任命する(同じ役職の前任者は解任)</summary>
    ''' <param name="charaID">キャラクターID</param>
    ''' <param name="yaka">役職</param>
    Public Sub AssignRole(ByVal charaID As Integer, ByVal yaka As ShipRole)
        Dim flt As CrewEntry
        For Each flt In Me.crew
            Dim f As CrewEntry = flt       '加入状況
            If f.Role = yaka Then
                f.Role = 0
                Exit For
            End If
        Next
        For Each flt In Me.crew
            Dim f As CrewEntry = flt       '加入状況
            If f.CrewId = charaID Then
                f.Role = yaka
                Exit For
            End If
        Next
    End Sub

    ''' <summary>役職を空席にする</summary>
    ''' <param name="yaka"></param>
    Public Sub ClearRole(ByVal yaka As ShipRole)
        Dim flt As CrewEntry
        For Each flt In Me.crew
            Dim f As CrewEntry = flt       '加入状況
            If f.Role = yaka Then
                f.Role = 0
                Exit For
            End If
        Next
    End Sub

    ''' <summary>船員の役職を解除する</summary>
    Public Sub ClearCrewRole(ByVal charaID As Integer)
        Dim f As CrewEntry
        For Each f In Me.crew
            With f
                If .CrewId = charaID Then
                    .Role = 0
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>船員を仲間にできる状態にする</summary>
    Public Sub SetInParty(ByVal charaID As Integer)
        Dim flt As CrewEntry
        For Each flt In Me.crew
            With flt
                If .CrewId = charaID Then
                    .Recruitable = True
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>船員を同行させる</summary>
    Public Sub MarkAsJoined(ByVal charaID As Integer)
        Dim flt As CrewEntry
        '-船員
        For Each flt In Me.crew
            With flt
                If .CrewId = charaID Then
                    .Joined = True
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>船員を離脱させる</summary>
    Public Sub MarkAsLeft(ByVal charaID As Integer)
        Dim flt As CrewEntry
        For Each flt In Me.crew
            With flt
                If .CrewId = charaID Then
                    .Joined = False
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>船員の所属を取得する</summary>
    ''' <param name="ID">キャラクターID</param>
    ''' <returns>0ならなし</returns>
    Public Function GetSailorGroup(ByVal ID As Integer) As Integer
        Dim rtn As Integer = 0
        Dim emp As StatBlock
        For Each emp In Me.stats
            Dim e As StatBlock = emp
            If e.Slot1 = ID Then
                rtn = e.Slot13
                Exit For
            End If
        Next
        Return rtn
    End Function

    ''' <summary>船員の加入条件の値を返す</summary>
    ''' <param name="ID">キャラクターID</param>
    Public Function GetShipValue(ByVal ID As Integer) As Integer
        Dim emp As StatBlock
        Dim rtn As Integer = 0
        For Each emp In Me.stats
            With emp
                If .Slot1 = ID Then
                    Dim rcu As Section20Record
                    rcu = GameData.Index.GetRecruitCondition(.Slot12)
                    rtn = rcu.Value
                    Exit For
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>船員の加入条件の値を返す</summary>
    ''' <param name="IDX">キャラクターID</param>
    Public Function GetShipCapacity(ByVal IDX As Integer) As Integer
        Dim rtn As Integer = 0
        Dim emp As StatBlock
        For Each emp In Me.stats
            With emp
                If .Slot1 = IDX Then
                    Dim lst As Section20Record
                    lst = GameData.Index.GetRecruitCondition(.Slot12)
                    rtn = lst.Value
                    Exit For
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>加入条件のアイテムがある場所を返す</summary>
    ''' <param name="IDX">キャラクターID</param>
    Public Function GetShipIncome(ByVal IDX As Integer) As Integer
        Dim rtn As Integer = 0
        Dim emp As StatBlock
        emp = Me.stats.Item("ID" & IDX)
        Dim col As Section20Record
        col = GameData.Index.GetRecruitCondition(emp.Slot12)
        If col.Kind = 2 Then
            rtn = GameData.Master.GetItemCaveId(col.Value)
        End If
        Return rtn
    End Function

    ''' <summary>指定した場所にある加入条件のアイテムIDを返す</summary>
    ''' <param name="IDX">場所のID</param>
    Public Function FindShipOwnerId(ByVal IDX As Integer) As Integer
        Dim rtn As Integer = 0
        Dim emp As StatBlock
        Dim ds3 As Section20Record
        Dim dsd As ShipRecord
        For Each emp In Me.stats
            With emp
                ds3 = GameData.Index.GetRecruitCondition(.Slot12)
                If ds3.Kind = 2 Then
                    dsd = GameData.Index.GetItem(ds3.Value)
                    If GameData.Master.GetItemCaveId(dsd.Id) = IDX Then
                        rtn = dsd.Id
                        Exit For
                    End If
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>勧誘の条件を調べる</summary>
    ''' <param name="charaID">キャラクターID</param>
    ''' <param name="canAccept">依頼を請けられるか</param>
    ''' <param name="message">表示する文字列</param>
    ''' <param name="questKind">条件の種類</param>
    ''' <param name="value">条件の値</param>
    Public Sub GetRecruitDialog(ByVal charaID As Integer, ByRef canAccept As Boolean, ByRef message As String, ByRef questKind As GameState.QuestKind, ByRef value As Integer)
        Dim emp As StatBlock
        Dim nuu As Section20Record
        Dim pis As CaveDefinition
        Dim nia As ExtendedRecord
        Dim dsc As ShipRecord
        Dim utu As RecordLine
        Dim lrs As ElevenFieldRecord
        For Each emp In Me.stats
            With emp
                If .Slot1 = charaID Then
                    If .Slot12 > 0 Then
                        nuu = GameData.Index.GetRecruitCondition(.Slot12)
                        questKind = nuu.Kind
                        canAccept = True
                        Select Case questKind
                            Case GameState.QuestKind.Exploration
                                dsc = GameData.Index.GetItem(nuu.Value)
                                pis = GameData.Index.GetCave(GameData.Master.GetItemCaveId(dsc.Id))
                                nia = GameData.Index.GetIsland(pis.RegionId)
                                value = dsc.Id
                                If GameData.Text.HasPendingEntry(questKind, charaID, dsc.Id) = False Then
                                    message = nia.Name & "の" & pis.Name & "にあるという" & vbCrLf
                                    message = message & dsc.Name & "をくれるなら仲間になるそうです" & vbCrLf & "依頼を請けますか?"
                                Else
                                    If GameData.Player.HasItemEntry(dsc.Id) = True Then
                                        message = nia.Name & "の" & pis.Name & "にあるという" & vbCrLf
                                        message = message & dsc.Name & "をくれるなら仲間になるそうです" & vbCrLf & "アイテムを渡しますか？"
                                    Else
                                        canAccept = False
                                        message = nia.Name & "の" & pis.Name & "にあるという" & vbCrLf
                                        message = message & dsc.Name & "を探す依頼を請けています"
                                    End If
                                End If
                            Case GameState.QuestKind.Payment
                                message = nuu.Value & "エニス払うなら仲間になるそうです"
                                value = nuu.Value
                                If nuu.Value <= GameData.Text.Money Then
                                    message = message & vbCrLf & "支払いますか?(" & GameData.Text.Money & "エニス所持)"
                                Else
                                    canAccept = False
                                    message = message & vbCrLf & "お金が足りません(" & GameData.Text.Money & "エニス所持)"
                                End If
                            Case GameState.QuestKind.MonsterHunt
                                utu = GameData.Index.GetSeaMonster(nuu.Value)
                                value = utu.Id
                                If GameData.Text.HasCompletedEntry(questKind, charaID, utu.Id) = True Then
                                    canAccept = False
                                    message = utu.Name & "を倒したことを報告しました"
                                    Call Me.SetInParty(charaID)
                                Else
                                    If GameData.Text.HasPendingEntry(questKind, charaID, utu.Id) = False Then
                                        message = utu.Name & "を倒したら仲間になるそうです" & vbCrLf & "依頼を請けますか?"
                                    Else
                                        canAccept = False
                                        message = utu.Name & "を倒す依頼を請けています"
                                    End If
                                End If
                            Case GameState.QuestKind.PirateHunt
                                lrs = GameData.Index.GetPirateShip(nuu.Value)
                                value = lrs.Id
                                If GameData.Text.HasCompletedEntry(questKind, charaID, lrs.Id) = True Then
                                    canAccept = False
                                    message = lrs.Name & "を倒したことを報告しました"
                                    Call Me.SetInParty(charaID)
                                Else
                                    If GameData.Text.HasPendingEntry(questKind, charaID, lrs.Id) = False Then
                                        message = lrs.Name & "を倒したら仲間になるそうです" & vbCrLf & "依頼を請けますか?"
                                    Else
                                        canAccept = False
                                        message = lrs.Name & "を倒す依頼を請けています"
                                    End If
                                End If
                        End Select
                    End If
                    Exit Sub
                End If
            End With
        Next
    End Sub

    ''' <summary>指定した所属の、まだ仲間にできない船員の一覧</summary>
    ''' <param name="ID">所属</param>
    Public Function BuildAvailableRows(ByVal ID As Integer) As ArrayList
        Dim rtn As New ArrayList
        Dim cls As Row
        '
        Dim fli As CrewEntry
        Dim emp As StatBlock
        Dim riu As StatBlock3
        Dim prp As IslandRecord
        For Each fli In Me.crew
            With fli
                If .Joined = False AndAlso .Recruitable = False Then
                    emp = Me.stats.Item("ID" & .CrewId)
                    If emp.Slot13 = ID Then
                        prp = GameData.Index.GetCrewProfile(.CrewId)
                        riu = GameData.Index.GetJob(emp.Slot2)
                        cls = New Row(13)
                        cls.SetCell(0, 0)
                        cls.SetCell(1, prp.Name)
                        cls.SetCell(2, riu.Name)
                        cls.SetCell(3, Me.GetRoleName(fli.Role))
                        cls.SetCell(4, Me.GetGenderName(prp.Gender))
                        cls.SetCell(5, emp.Slot14)
                        cls.SetCell(6, emp.Slot15)
                        cls.SetCell(7, emp.Slot5)
                        cls.SetCell(8, emp.Slot6)
                        cls.SetCell(9, emp.Slot7)
                        cls.SetCell(10, emp.Slot8)
                        cls.SetCell(11, emp.Slot9)
                        cls.SetCell(12, emp.Slot10)
                        cls.SetCell(13, fli.CrewId)
                        rtn.Add(cls)
                    End If
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>指定した所属の、仲間にできる待機中の船員の一覧</summary>
    ''' <param name="ID">所属</param>
    Public Function BuildWaitingRows(ByVal ID As Integer) As ArrayList
        Dim rtn As New ArrayList
        Dim cls As Row
        '
        Dim fli As CrewEntry
        Dim emp As StatBlock
        Dim riu As StatBlock3
        Dim prp As IslandRecord
        For Each fli In Me.crew
            With fli
                If .Joined = False AndAlso .Recruitable = True Then
                    emp = Me.stats.Item("ID" & .CrewId)
                    If emp.Slot13 = ID Then
                        prp = GameData.Index.GetCrewProfile(.CrewId)
                        riu = GameData.Index.GetJob(emp.Slot2)
                        cls = New Row(13)
                        cls.SetCell(0, 0)
                        cls.SetCell(1, prp.Name)
                        cls.SetCell(2, riu.Name)
                        cls.SetCell(3, Me.GetRoleName(fli.Role))
                        cls.SetCell(4, Me.GetGenderName(prp.Gender))
                        cls.SetCell(5, emp.Slot14)
                        cls.SetCell(6, emp.Slot15)
                        cls.SetCell(7, emp.Slot5)
                        cls.SetCell(8, emp.Slot6)
                        cls.SetCell(9, emp.Slot7)
                        cls.SetCell(10, emp.Slot8)
                        cls.SetCell(11, emp.Slot9)
                        cls.SetCell(12, emp.Slot10)
                        cls.SetCell(13, fli.CrewId)
                        rtn.Add(cls)
                    End If
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>船長と、同行中または対象の船員の能力一覧を返す</summary>
    ''' <param name="mune">同行中の船員を取得するならtrue</param>
    Public Function BuildCrewRows(Optional mune As Boolean = True) As ArrayList
        Dim rtn As New ArrayList
        Dim cls As Row
        cls = New Row(10)
        Dim fra As StatBlock = Me.captain
        cls.SetCell(0, 0)
        cls.SetCell(1, GameData.Text.PlayerName)
        cls.SetCell(2, fra.Slot15)
        cls.SetCell(3, fra.Slot5)
        cls.SetCell(4, fra.Slot6)
        cls.SetCell(5, fra.Slot7)
        cls.SetCell(6, fra.Slot8)
        cls.SetCell(7, fra.Slot9)
        cls.SetCell(8, fra.Slot10)
        cls.SetCell(9, fra.Slot11)
        cls.SetCell(10, 100)
        rtn.Add(cls)
        Dim fli As CrewEntry
        Dim b As Boolean
        Dim emp As StatBlock
        Dim prp As IslandRecord
        For Each fli In Me.crew
            With fli
                b = False
                If mune = True AndAlso .Joined = True Then
                    b = True
                ElseIf mune = False AndAlso GameData.Text.HasEntryFromSource(.CrewId) Then
                    b = True
                End If
                If b = True Then
                    emp = Me.stats.Item("ID" & .CrewId)
                    prp = GameData.Index.GetCrewProfile(.CrewId)
                    cls = New Row(10)
                    With emp
                        cls.SetCell(0, 0)
                        cls.SetCell(1, prp.Name)
                        cls.SetCell(2, .Slot15)
                        cls.SetCell(3, .Slot5)
                        cls.SetCell(4, .Slot6)
                        cls.SetCell(5, .Slot7)
                        cls.SetCell(6, .Slot8)
                        cls.SetCell(7, .Slot9)
                        cls.SetCell(8, .Slot10)
                        cls.SetCell(9, .Slot11)
                        cls.SetCell(10, .Slot1)
                    End With
                    rtn.Add(cls)
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>船長と同行中の船員の名前とIDを返す</summary>
    Public Function BuildTargetRows() As ArrayList
        Dim rtn As New ArrayList
        Dim cls As Row
        cls = New Row(2)
        cls.SetCell(0, GameData.Text.PlayerName)
        cls.SetCell(1, Me.GetSailorDisplayName(100))
        cls.SetCell(2, 100)
        rtn.Add(cls)
        Dim fli As CrewEntry
        Dim emp As StatBlock
        For Each fli In Me.crew
            With fli
                If .Joined = True Then
                    emp = Me.stats.Item("ID" & .CrewId)
                    cls = New Row(2)
                    With emp
                        cls.SetCell(0, Me.GetBaseName(.Slot1))
                        cls.SetCell(1, Me.GetSailorDisplayName(.Slot1))
                        cls.SetCell(2, .Slot1)
                    End With
                    rtn.Add(cls)
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>同行中の船員の詳細を返す</summary>
    ''' <param name="mune">Falseなら船長も含める</param>
    ''' <remarks>名前, 種族, 役職, 性別, 能力を格納する</remarks>
    Public Function BuildMemberRows(Optional ByVal mune As Boolean = True) As ArrayList
        Dim rtn As New ArrayList
        Dim cls As Row
        Dim emp As StatBlock
        Dim riu As StatBlock3
        If mune = False Then
            emp = Me.captain
            riu = GameData.Index.GetJob(Me.captain.Slot2)
            cls = New Row(13)
            cls.SetCell(0, 0)
            cls.SetCell(1, GameData.Text.PlayerName)
            cls.SetCell(2, riu.Name)
            cls.SetCell(3, "")
            cls.SetCell(4, "")
            cls.SetCell(5, emp.Slot14)
            cls.SetCell(6, emp.Slot15)
            cls.SetCell(7, emp.Slot5)
            cls.SetCell(8, emp.Slot6)
            cls.SetCell(9, emp.Slot7)
            cls.SetCell(10, emp.Slot8)
            cls.SetCell(11, emp.Slot9)
            cls.SetCell(12, emp.Slot10)
            cls.SetCell(13, 100)
            rtn.Add(cls)
        End If
        '船員
        Dim flt As CrewEntry
        Dim emp2 As StatBlock
        Dim plu As StatBlock3
        Dim prp As IslandRecord
        For Each flt In Me.crew
            Dim f As CrewEntry = flt       '加入状況
            If f.Joined = True Then '同行中
                emp2 = Me.stats.Item("ID" & f.CrewId)
                prp = GameData.Index.GetCrewProfile(f.CrewId)
                plu = GameData.Index.GetJob(emp2.Slot2)
                cls = New Row(13)
                cls.SetCell(0, 0)
                cls.SetCell(1, prp.Name)
                cls.SetCell(2, plu.Name)
                cls.SetCell(3, Me.GetRoleName(f.Role))
                cls.SetCell(4, Me.GetGenderName(prp.Gender))
                cls.SetCell(5, emp2.Slot14)
                cls.SetCell(6, emp2.Slot15)
                cls.SetCell(7, emp2.Slot5)
                cls.SetCell(8, emp2.Slot6)
                cls.SetCell(9, emp2.Slot7)
                cls.SetCell(10, emp2.Slot8)
                cls.SetCell(11, emp2.Slot9)
                cls.SetCell(12, emp2.Slot10)
                cls.SetCell(13, f.CrewId)
                rtn.Add(cls)
            End If
        Next
        Return rtn
    End Function

    ''' <summary>指定したキャラクターIDの能力を取得</summary>
    ''' <param name="charaID">100:船長 / その他:キャラクターID</param>
    Public Function GetSailor(ByVal charaID As Integer) As StatBlock
        Dim rtn As StatBlock
        If charaID = 100 Then
            rtn = Me.captain
        Else
            rtn = CType(Me.stats.Item("ID" & charaID), StatBlock)
        End If
        Return rtn
    End Function

    ''' <summary>指定したキャラクターが同行中か取得する</summary>
    ''' <param name="charaID">キャラクターID</param>
    Public Function IsJoined(ByVal charaID As Integer) As Boolean
        Dim rtn As Boolean = False
        If charaID = 100 Then
            rtn = True
        Else
            Dim flt As CrewEntry
            For Each flt In Me.crew
                Dim f As CrewEntry = flt '加入状況
                If f.CrewId = charaID Then
                    rtn = f.Joined
                    Exit For
                End If
            Next
        End If
        Return rtn
    End Function

    ''' <summary>同行中の人数を取得する</summary>
    Public Function CountJoined() As Integer
        Dim rtn As Integer = 0
        Dim flt As CrewEntry
        For Each flt In Me.crew
            Dim f As CrewEntry = flt  '加入状況
            If f.Joined = True Then
                rtn += 1
            End If
        Next
        Return rtn
    End Function

    ''' <summary>同行中の船員の戦力の合計</summary>
    Public Function SumJoinedPower() As Integer
        Dim rtn As Integer = 0
        Dim flt As CrewEntry
        Dim emp As StatBlock
        For Each flt In Me.crew
            With flt
                If .Joined = True Then
                    emp = Me.stats.Item("ID" & .CrewId)
                    rtn += emp.Slot14
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>スキルを習得する</summary>
    ''' <param name="ID">100:船長 / その他:キャラクターID</param>
    ''' <param name="value">スキルID</param>
    Public Sub LearnSkill(ByVal ID As Integer, ByVal value As Integer)
        Dim rsv As LearnedSkill
        If ID = 100 Then
            '-空いている枠に登録
            If Me.captainSkills(0).GetValue() = 0 Then
                Me.captainSkills(0).SetValue(value)
            Else
                Me.captainSkills(1).SetValue(value)
            End If
        Else
            '-船員
            For Each rsv In Me.skills
                With rsv     'スキル情報
                    If .OwnerId = ID Then
                        If .SkillId = value Then
                            .Learned = True
                            Exit For
                        End If
                    End If
                End With
            Next
        End If
    End Sub

    ''' <summary>能力の名称を返す</summary>
    ''' <param name="inside">能力の番号</param>
    Public Function GetStatLabel(ByVal inside As Integer) As String
        Dim rtn As String = ""
        Select Case inside
            Case 0
                rtn = "体力"
            Case 1
                rtn = "筋力"
            Case 2
                rtn = "敏捷"
            Case 3
                rtn = "知性"
            Case 4
                rtn = "精神"
            Case 5
                rtn = "魅力"
            Case Else
                rtn = ""
        End Select
        Return rtn
    End Function

    ''' <summary>キャラクターに経験値を与える</summary>
    ''' <param name="ID">100:船長 / その他:キャラクターID</param>
    ''' <param name="Experience">経験値</param>
    ''' <returns>レベルアップの結果</returns>
    Public Function GainExperience(ByVal ID As Integer, ByVal Experience As Integer) As String
        Dim rtn As String = ""
        Dim cri As Double
        Dim riu As StatBlock3
        Dim us1 As String
        Dim n As Integer
        Dim j As Integer
        If ID = 100 Then
            With Me.captainEntry
                If Me.captain.Slot15 < 99 Then
                    .Experience += Experience
                    If .Experience >= 100 Then
                        n = .Experience \ 100
                        .Experience -= (100 * n)
                        If Me.captain.Slot15 + n > 99 Then
                            n = 99 - Me.captain.Slot15
                        End If
                        Me.captain.Slot15 += n
                        rtn = GameData.Text.PlayerName & "はLv" & Me.captain.Slot15 & "になった"
                        '-上昇値
                        Dim coz(5) As Integer
                        Dim sousyoumae(5) As Integer
                        sousyoumae(0) = Me.captain.Slot5
                        sousyoumae(1) = Me.captain.Slot6
                        sousyoumae(2) = Me.captain.Slot7
                        sousyoumae(3) = Me.captain.Slot8
                        sousyoumae(4) = Me.captain.Slot9
                        sousyoumae(5) = Me.captain.Slot10
                        riu = GameData.Index.GetJob(Me.captain.Slot2)
                        For j = 1 To n
                            .VitalityGrowth += (riu.Vitality * 3 + Calc.RandomBetween(0, 5) + Me.captain.Slot4)
                            .StrengthGrowth += (riu.Strength * 3 + Calc.RandomBetween(0, 5) + Me.captain.Slot4)
                            .AgilityGrowth += (riu.Agility * 3 + Calc.RandomBetween(0, 5) + Me.captain.Slot4)
                            .IntelligenceGrowth += (riu.Intelligence * 3 + Calc.RandomBetween(0, 5) + Me.captain.Slot4)
                            .SpiritGrowth += (riu.Spirit * 3 + Calc.RandomBetween(0, 5) + Me.captain.Slot4)
                            .CharmGrowth += (riu.Charm * 3 + Calc.RandomBetween(0, 5) + Me.captain.Slot4)
                        Next
                        '-
                        Dim sousyoum(5) As Integer
                        cri = 2 + (riu.Vitality * 2 / 10)
                        sousyoum(0) = CInt(Fix(.VitalityGrowth \ 11 * cri))
                        sousyoum(1) = .StrengthGrowth \ 11
                        sousyoum(2) = .AgilityGrowth \ 11
                        sousyoum(3) = .IntelligenceGrowth \ 11
                        sousyoum(4) = .SpiritGrowth \ 11
                        sousyoum(5) = .CharmGrowth \ 11
                        .VitalityGrowth -= (sousyoum(0) * 11)
                        .StrengthGrowth -= (sousyoum(1) * 11)
                        .AgilityGrowth -= (sousyoum(2) * 11)
                        .IntelligenceGrowth -= (sousyoum(3) * 11)
                        .SpiritGrowth -= (sousyoum(4) * 11)
                        .CharmGrowth -= (sousyoum(5) * 11)
                        Me.captain.Slot5 += sousyoum(0)
                        Me.captain.Slot6 += sousyoum(1)
                        Me.captain.Slot7 += sousyoum(2)
                        Me.captain.Slot8 += sousyoum(3)
                        Me.captain.Slot9 += sousyoum(4)
                        Me.captain.Slot10 += sousyoum(5)
                        '-
                        coz(0) = Me.captain.Slot5
                        coz(1) = Me.captain.Slot6
                        coz(2) = Me.captain.Slot7
                        coz(3) = Me.captain.Slot8
                        coz(4) = Me.captain.Slot9
                        coz(5) = Me.captain.Slot10
                        us1 = ""
                        '-前の文字に追加
                        For j = 0 To 5
                            If sousyoum(j) > 0 Then
                                us1 &= Me.GetStatLabel(j) & "が" & coz(j) & "(+" & sousyoum(j) & ")、"
                            End If
                        Next
                        If us1 <> "" Then
                            us1 = Left(us1, us1.Length - 1) & "になった"
                            rtn = Calc.AppendLine(rtn, us1)
                        End If
                    End If
                End If
            End With
            Return rtn
        End If
        Dim flt As CrewEntry
        For Each flt In Me.crew
            With flt        '加入状況
                If .CrewId = ID Then
                    Dim emp As StatBlock = Me.stats.Item("ID" & ID)
                    If emp.Slot15 < 99 Then
                        .Experience += Experience
                        If .Experience >= 100 Then
                            n = .Experience \ 100
                            .Experience -= (100 * n)
                            Dim rsv As IslandRecord = GameData.Index.GetCrewProfile(.CrewId)
                            If emp.Slot15 + n > 99 Then
                                n = 99 - emp.Slot15
                            End If
                            emp.Slot15 += n
                            rtn = rsv.Name & "はLv" & emp.Slot15 & "になった"
                            '-上昇値
                            Dim coz(5) As Integer
                            Dim sousyoumae(5) As Integer
                            sousyoumae(0) = emp.Slot5
                            sousyoumae(1) = emp.Slot6
                            sousyoumae(2) = emp.Slot7
                            sousyoumae(3) = emp.Slot8
                            sousyoumae(4) = emp.Slot9
                            sousyoumae(5) = emp.Slot10
                            riu = GameData.Index.GetJob(emp.Slot2)
                            For j = 1 To n
                                .VitalityGrowth += (riu.Vitality * 3 + Calc.RandomBetween(0, 5) + emp.Slot4)
                                .StrengthGrowth += (riu.Strength * 3 + Calc.RandomBetween(0, 5) + emp.Slot4)
                                .AgilityGrowth += (riu.Agility * 3 + Calc.RandomBetween(0, 5) + emp.Slot4)
                                .IntelligenceGrowth += (riu.Intelligence * 3 + Calc.RandomBetween(0, 5) + emp.Slot4)
                                .SpiritGrowth += (riu.Spirit * 3 + Calc.RandomBetween(0, 5) + emp.Slot4)
                                .CharmGrowth += (riu.Charm * 3 + Calc.RandomBetween(0, 5) + emp.Slot4)
                            Next
                            '-
                            Dim sousyoum(5) As Integer
                            cri = 2 + (riu.Vitality * 2 / 10)
                            sousyoum(0) = CInt(Fix(.VitalityGrowth \ 11 * cri))
                            sousyoum(1) = .StrengthGrowth \ 11
                            sousyoum(2) = .AgilityGrowth \ 11
                            sousyoum(3) = .IntelligenceGrowth \ 11
                            sousyoum(4) = .SpiritGrowth \ 11
                            sousyoum(5) = .CharmGrowth \ 11
                            .VitalityGrowth -= (sousyoum(0) * 11)
                            .StrengthGrowth -= (sousyoum(1) * 11)
                            .AgilityGrowth -= (sousyoum(2) * 11)
                            .IntelligenceGrowth -= (sousyoum(3) * 11)
                            .SpiritGrowth -= (sousyoum(4) * 11)
                            .CharmGrowth -= (sousyoum(5) * 11)
                            emp.Slot5 += sousyoum(0)
                            emp.Slot6 += sousyoum(1)
                            emp.Slot7 += sousyoum(2)
                            emp.Slot8 += sousyoum(3)
                            emp.Slot9 += sousyoum(4)
                            emp.Slot10 += sousyoum(5)
                            '-
                            coz(0) = emp.Slot5
                            coz(1) = emp.Slot6
                            coz(2) = emp.Slot7
                            coz(3) = emp.Slot8
                            coz(4) = emp.Slot9
                            coz(5) = emp.Slot10
                            us1 = ""
                            '-前の文字に追加
                            For j = 0 To 5
                                If sousyoum(j) > 0 Then
                                    us1 &= Me.GetStatLabel(j) & "が" & coz(j) & "(+" & sousyoum(j) & ")、"
                                End If
                            Next
                            If us1 <> "" Then
                                us1 = Left(us1, us1.Length - 1) & "になった"
                                rtn = Calc.AppendLine(rtn, us1)
                            End If
                        End If
                    End If
                    Exit For
                End If
            End With
        Next
        Return rtn
    End Function

    ''' <summary>レベルと能力から戦力を算出する(50単位)</summary>
    ''' <param name="level">レベル</param>
    ''' <param name="hp">体力</param>
    ''' <param name="power">筋力</param>
    Private Function CalculateRating(ByVal level As Integer, ByVal hp As Integer, ByVal power As Integer) As Integer
        Dim rtn As Integer = CInt(Math.Pow(level, 2) * 10 + hp * 5 + power * 10)
        rtn = (rtn \ 50) * 50
        Return rtn
    End Function

    ''' <summary>レベルに応じた能力値を算出する</summary>
    Private Sub RollStatsForLevel(ByRef jyf As StatBlock, ByVal seed As Integer)
        Dim riu As StatBlock3 = GameData.Index.GetJob(jyf.Slot2)
        Dim i As Integer
        Dim saikoro As Integer()

        Dim indexNO As Integer()
        '-
        saikoro = Calc.RandomInts(10, 1, 100000000, seed)
        indexNO = Calc.RandomInts(6, 6, 18, saikoro(0))
        With jyf
            .Slot5 = (riu.Vitality + indexNO(0) \ 2) * 4
            .Slot6 = riu.Strength + indexNO(1)
            .Slot7 = riu.Agility + indexNO(2)
            .Slot8 = riu.Intelligence + indexNO(3)
            .Slot9 = riu.Spirit + indexNO(4)
            .Slot10 = riu.Charm + indexNO(5)
        End With
        If jyf.Slot15 <= 1 Then
            Exit Sub
        End If
        Dim lzg As StatBlock3 = riu
        Dim ltm() As Integer
        ltm = Calc.RandomInts(jyf.Slot15 - 1, 0, 5, saikoro(1))
        Dim tdk() As Integer
        tdk = Calc.RandomInts(jyf.Slot15 - 1, 0, 5, saikoro(2))
        Dim tfi() As Integer
        tfi = Calc.RandomInts(jyf.Slot15 - 1, 0, 5, saikoro(3))
        Dim tfk() As Integer
        tfk = Calc.RandomInts(jyf.Slot15 - 1, 0, 5, saikoro(4))
        Dim tfm() As Integer
        tfm = Calc.RandomInts(jyf.Slot15 - 1, 0, 5, saikoro(5))
        Dim tfo() As Integer
        tfo = Calc.RandomInts(jyf.Slot15 - 1, 0, 5, saikoro(6))
        Dim total(5) As Integer
        For i = 0 To jyf.Slot15 - 2
            total(0) += (lzg.Vitality * 3 + ltm(i) + jyf.Slot4)
            total(1) += (lzg.Strength * 3 + tdk(i) + jyf.Slot4)
            total(2) += (lzg.Agility * 3 + tfi(i) + jyf.Slot4)
            total(3) += (lzg.Intelligence * 3 + tfk(i) + jyf.Slot4)
            total(4) += (lzg.Spirit * 3 + tfm(i) + jyf.Slot4)
            total(5) += (lzg.Charm * 3 + tfo(i) + jyf.Slot4)
        Next
        With jyf
            .Slot5 += (1 + total(0) \ 11) * 4
            .Slot6 += 1 + total(1) \ 11
            .Slot7 += 1 + total(2) \ 11
            .Slot8 += 1 + total(3) \ 11
            .Slot9 += 1 + total(4) \ 11
            .Slot10 += 1 + total(5) \ 11
        End With
        lzg = Nothing
    End Sub

    ''' <summary>船長と船員の名簿を作成する</summary>
    ''' <param name="strength_total">0より大きければ乱数の種として船員を生成、それ以外は既定の船員データから作成</param>
    ''' <param name="number">船長の種族の番号</param>
    Public Sub BuildRoster(ByVal strength_total As Integer, ByVal number As Integer)
        Dim l As Collection
        l = GameData.Index.GetCrewProfiles()
        Me.ClearAll()
        Dim entry As CrewEntry
        Dim member As StatBlock
        Dim raceId As Integer
        Select Case number
            Case 0
                raceId = 9
            Case 1
                raceId = 20
            Case 2
                raceId = 22
            Case 3
                raceId = 4
            Case 4
                raceId = 13
            Case 5
                raceId = 26
            Case 6
                raceId = 3
            Case 7
                raceId = 7
            Case 8
                raceId = 11
            Case 9
                raceId = 15
            Case 10
                raceId = 16
            Case 11
                raceId = 18
        End Select
        Dim i As Integer = 0
        Dim low As Integer
        Dim high As Integer
        Dim race As StatBlock3
        For i = 0 To 1
            Me.captainSkills(i) = New Counter(GameData.Text.PlayerName, 0, "")
        Next
        Me.captain = New StatBlock(GameData.Text.PlayerName)
        With Me.captain
            .Slot1 = 100
            .Slot2 = raceId
            .Slot15 = 1
            .Slot16 = Calc.RandomBetween(1, 7)
            .Slot17 = Calc.RandomBetween(8, 17)
            .Slot18 = Calc.RandomBetween(18, 27)
            .Slot4 = Calc.RandomBetween(8, 10)
            race = GameData.Index.GetJob(.Slot2)
            low = 6
            high = 16
            .Slot5 = Calc.RandomBetween(race.Vitality + 5, race.Vitality + 10) * 4
            .Slot6 = Calc.RandomBetween(race.Strength + low, race.Strength + high)
            .Slot7 = Calc.RandomBetween(race.Agility + low, race.Agility + high)
            .Slot8 = Calc.RandomBetween(race.Intelligence + low, race.Intelligence + high)
            .Slot9 = Calc.RandomBetween(race.Spirit + low, race.Spirit + high)
            .Slot10 = Calc.RandomBetween(race.Charm + low, race.Charm + high)
            Me.captainEntry = New CrewEntry("ID" & .Slot1)
            Me.captainEntry.CrewId = .Slot1
            Me.captainEntry.Recruitable = True
        End With
        If strength_total > 0 Then
            Dim seeds As Integer()
            Dim statSeeds As Integer()
            Dim levels As Integer()
            Dim malePool(23) As Integer
            Dim maleCount As Integer = 0
            Dim femalePool(27) As Integer
            Dim femaleCount As Integer = 0
            Dim maleRaces As Integer()
            Dim femaleRaces As Integer()
            Dim growthLow As Integer()
            Dim growthMid As Integer()
            Dim growthHigh As Integer()
            Dim growthTop As Integer()
            Dim conditions As Integer()
            Dim countLow As Integer()
            Dim countMid As Integer()
            Dim countHigh As Integer()
            Dim countTop As Integer()
            Dim groups As Integer()
            Dim traits16 As Integer()
            Dim traits17 As Integer()
            Dim traits18 As Integer()
            Dim learnedMid As Integer()
            Dim learnedHigh As Integer()
            Dim learnedTop As Integer()
            Dim idxLow As Integer
            Dim idxMid As Integer
            Dim idxHigh As Integer
            Dim idxTop As Integer
            Dim skillTable(,) As Integer
            Dim skillCount() As Integer
            Dim shuffleSeeds As Integer()
            Dim list() As Integer
            Dim shuffled As Integer()
            Dim count As Integer
            Dim k As Integer
            Dim g As Integer
            Dim n As Integer
            Dim idx As Integer
            Dim groupNo As Integer
            Dim profile As IslandRecord
            seeds = Calc.RandomInts(21, 1, 10000000, strength_total)
            statSeeds = Calc.RandomInts(52, 1, 10000000, seeds(0))
            levels = Calc.RandomInts(52, 1, 30, seeds(1))
            For Each r As StatBlock3 In GameData.Index.GetJobs()
                If r.Gender = 1 Then
                    malePool(maleCount) = r.Id
                    malePool(maleCount + 1) = r.Id
                    maleCount += 2
                Else
                    femalePool(femaleCount) = r.Id
                    femalePool(femaleCount + 1) = r.Id
                    femaleCount += 2
                End If
            Next
            maleRaces = Calc.Shuffle(malePool, seeds(2))
            femaleRaces = Calc.Shuffle(femalePool, seeds(3))
            growthLow = Calc.RandomInts(52, 7, 10, seeds(4))
            growthMid = Calc.RandomInts(52, 6, 9, seeds(5))
            growthHigh = Calc.RandomInts(52, 5, 8, seeds(6))
            growthTop = Calc.RandomInts(52, 4, 7, seeds(7))
            conditions = Calc.Shuffle(Calc.Sequence(1, 52), seeds(8))
            countLow = Calc.RandomInts(52, 0, 2, seeds(9))
            countMid = Calc.RandomInts(52, 1, 5, seeds(10))
            countHigh = Calc.RandomInts(52, 3, 6, seeds(11))
            countTop = Calc.RandomInts(52, 4, 8, seeds(12))
            groups = Calc.RandomSpread(52, 1, 20, seeds(13))
            traits16 = Calc.RandomSpread(52, 1, 7, seeds(14))
            traits17 = Calc.RandomSpread(52, 8, 17, seeds(15))
            traits18 = Calc.RandomSpread(52, 18, 27, seeds(16))
            learnedMid = Calc.RandomSpread(52, 0, 1, seeds(17))
            learnedHigh = Calc.RandomSpread(52, 0, 2, seeds(18))
            learnedTop = Calc.RandomSpread(52, 1, 2, seeds(19))
            idxLow = 0
            idxMid = 0
            idxHigh = 0
            idxTop = 0
            ReDim skillTable(26, 8)
            ReDim skillCount(26)
            shuffleSeeds = Calc.RandomInts(26, 1, 10000000, seeds(20))
            For Each sk As Section12Record In GameData.Index.GetSkills()
                Dim skillId As Integer = sk.Id
                If skillId < 61 OrElse skillId > 65 Then
                    If skillId < 82 OrElse skillId > 89 Then
                        skillTable(sk.Group, skillCount(sk.Group)) = sk.Id
                        skillCount(sk.Group) += 1
                    End If
                End If
            Next
            skillTable(22, 0) = 1
            skillTable(22, 1) = 2
            skillTable(22, 2) = 3
            skillTable(22, 3) = 4
            skillTable(16, 0) = 62
            skillTable(16, 1) = 63
            skillTable(16, 2) = 64
            skillTable(16, 3) = 65
            For g = 1 To 26
                count = 0
                k = 0
                Do
                    If skillTable(g, k) <= 0 Then
                        Exit Do
                    End If
                    count += 1
                    k += 1
                Loop While k <= 8
                ReDim list(count - 1)
                For n = 0 To count - 1
                    list(n) = skillTable(g, n)
                Next
                shuffled = Calc.Shuffle(list, shuffleSeeds(g - 1))
                For n = 0 To count - 1
                    skillTable(g, n) = shuffled(n)
                Next
                skillCount(g) = 0
            Next
            '-
            maleCount = 0
            femaleCount = 0
            For idx = 0 To 51
                member = New StatBlock("ID" & idx + 1)
                '-IDの代入
                member.Slot1 = idx + 1
                profile = GameData.Index.GetCrewProfile(member.Slot1)
                member.Slot15 = levels(idx)
                If profile.Gender = 1 Then
                    member.Slot2 = maleRaces(maleCount)
                    maleCount += 1
                Else
                    member.Slot2 = femaleRaces(femaleCount)
                    femaleCount += 1
                End If
                Select Case member.Slot15
                    Case 1 To 5
                        member.Slot4 = growthLow(idxLow)
                        member.Slot11 = countLow(idxLow)
                        idxLow += 1
                    Case 6 To 12
                        member.Slot4 = growthMid(idxMid)
                        member.Slot11 = countMid(idxMid)
                        idxMid += 1
                    Case 13 To 20
                        member.Slot4 = growthHigh(idxHigh)
                        member.Slot11 = countHigh(idxHigh)
                        idxHigh += 1
                    Case Else
                        member.Slot4 = growthTop(idxTop)
                        member.Slot11 = countTop(idxTop)
                        idxTop += 1
                End Select
                Me.RollStatsForLevel(member, statSeeds(idx))         '-レベルからその時点での能力を算出
                member.Slot12 = conditions(idx)
                member.Slot13 = groups(idx)
                member.Slot16 = traits16(idx)
                member.Slot17 = traits17(idx)
                member.Slot18 = traits18(idx)
                member.Slot14 = Me.CalculateRating(member.Slot15, member.Slot5, member.Slot6)
                Me.stats.Add(member, "ID" & member.Slot1,)
                '-スキル情報
                Dim zl As New LearnedSkill("ID" & member.Slot1)
                Dim zl2 As New LearnedSkill("ID" & member.Slot1)
                zl.OwnerId = member.Slot1
                zl2.OwnerId = member.Slot1
                Select Case member.Slot2
                    Case 16, 17
                        zl.SkillId = 61
                        zl2.SkillId = skillTable(16, skillCount(16))
                        skillCount(16) += 1
                    Case 7, 8
                        groupNo = 7
                        zl.SkillId = skillTable(groupNo, skillCount(groupNo) * 2)
                        zl2.SkillId = skillTable(groupNo, skillCount(groupNo) * 2 + 1)
                        skillCount(groupNo) += 1
                    Case 9, 10
                        groupNo = 9
                        zl.SkillId = skillTable(groupNo, skillCount(groupNo) * 2)
                        zl2.SkillId = skillTable(groupNo, skillCount(groupNo) * 2 + 1)
                        skillCount(groupNo) += 1
                    Case 11, 12
                        groupNo = 11
                        zl.SkillId = skillTable(groupNo, skillCount(groupNo) * 2)
                        zl2.SkillId = skillTable(groupNo, skillCount(groupNo) * 2 + 1)
                        skillCount(groupNo) += 1
                    Case 13, 14
                        groupNo = 13
                        zl.SkillId = skillTable(groupNo, skillCount(groupNo) * 2)
                        zl2.SkillId = skillTable(groupNo, skillCount(groupNo) * 2 + 1)
                        skillCount(groupNo) += 1
                    Case 18, 19
                        groupNo = 18
                        zl.SkillId = skillTable(groupNo, skillCount(groupNo) * 2)
                        zl2.SkillId = skillTable(groupNo, skillCount(groupNo) * 2 + 1)
                        skillCount(groupNo) += 1
                    Case 20, 21
                        groupNo = 20
                        zl.SkillId = skillTable(groupNo, skillCount(groupNo) * 2)
                        zl2.SkillId = skillTable(groupNo, skillCount(groupNo) * 2 + 1)
                        skillCount(groupNo) += 1
                    Case 22, 23
                        groupNo = 22
                        If skillTable(groupNo, skillCount(groupNo)) = 1 Then
                            zl.SkillId = 82
                            zl2.SkillId = 83
                        ElseIf skillTable(groupNo, skillCount(groupNo)) = 2 Then
                            zl.SkillId = 84
                            zl2.SkillId = 85
                        ElseIf skillTable(groupNo, skillCount(groupNo)) = 3 Then
                            zl.SkillId = 86
                            zl2.SkillId = 87
                        ElseIf skillTable(groupNo, skillCount(groupNo)) = 4 Then
                            zl.SkillId = 88
                            zl2.SkillId = 89
                        End If
                        skillCount(groupNo) += 1
                    Case Else
                        zl.SkillId = skillTable(member.Slot2, skillCount(member.Slot2) * 2)
                        zl2.SkillId = skillTable(member.Slot2, skillCount(member.Slot2) * 2 + 1)
                        skillCount(member.Slot2) += 1
                End Select
                Select Case member.Slot15
                    Case 1 To 5
                    Case 6 To 12
                        If learnedMid(idxMid - 1) > 0 Then
                            zl.Learned = True
                        End If
                        If learnedMid(idxMid - 1) > 1 Then
                            zl2.Learned = True
                        End If
                    Case 13 To 20
                        If learnedHigh(idxHigh - 1) > 0 Then
                            zl.Learned = True
                        End If
                        If learnedHigh(idxHigh - 1) > 1 Then
                            zl2.Learned = True
                        End If
                    Case Else
                        If learnedTop(idxTop - 1) > 0 Then
                            zl.Learned = True
                        End If
                        If learnedTop(idxTop - 1) > 1 Then
                            zl2.Learned = True
                        End If
                End Select
                Me.skills.Add(zl,,,)
                Me.skills.Add(zl2,,,)
                entry = New CrewEntry("ID" & member.Slot1)
                entry.CrewId = member.Slot1
                If member.Slot12 = 0 Then
                    entry.Recruitable = True
                End If
                Me.crew.Add(entry, "ID" & member.Slot1,)
            Next
        Else
            For Each tp As IslandRecord In l
                Dim bpu As IslandRecord = tp
                member = New StatBlock("ID" & bpu.Id)
                member.Slot1 = bpu.Id
                member.Slot3 = bpu.Wealth
                member.Slot10 = bpu.Charm
                member.Slot12 = bpu.RecruitConditionId
                member.Slot8 = bpu.Intelligence
                member.Slot13 = bpu.HomeIslandId
                member.Slot15 = bpu.Wealth - 14
                If member.Slot15 <= 0 Then
                    member.Slot15 = 1
                End If
                member.Slot9 = bpu.Spirit
                member.Slot2 = bpu.RaceId
                member.Slot5 = bpu.Vitality * 4
                member.Slot6 = bpu.Strength
                member.Slot4 = bpu.GrowthBonus
                member.Slot7 = bpu.Agility
                member.Slot11 = bpu.MaxSp
                member.Slot14 = Me.CalculateRating(member.Slot15, bpu.Vitality, bpu.Strength)
                member.Slot16 = bpu.BodyTrait
                member.Slot17 = bpu.BattleTrait
                member.Slot18 = bpu.RoleTrait
                Dim skl1 As New LearnedSkill("ID" & bpu.Id)
                skl1.OwnerId = bpu.Id
                skl1.SkillId = bpu.FirstSkillId
                If bpu.LearnedSkillCount > 0 Then
                    skl1.Learned = True
                End If
                Me.skills.Add(skl1,,,)
                Dim skl2 As New LearnedSkill("ID" & bpu.Id)
                skl2.OwnerId = bpu.Id
                skl2.SkillId = bpu.SecondSkillId
                If bpu.LearnedSkillCount > 1 Then
                    skl2.Learned = True
                End If
                Me.skills.Add(skl2,,,)
                entry = New CrewEntry("ID" & bpu.Id)
                entry.CrewId = bpu.Id
                If bpu.RecruitConditionId = 0 Then
                    entry.Recruitable = True
                End If
                Me.crew.Add(entry, "ID" & bpu.Id,)
                Me.stats.Add(member, "ID" & bpu.Id,)
            Next
        End If
    End Sub

    ''' <summary>船員の性格を振り直す</summary>
    Private Sub ReassignTraits()
        Dim saikoro As Integer()
        saikoro = Calc.RandomInts(21, 1, 10000000, 1)
        Dim traits As Integer()
        traits = Calc.RandomSpread(52, 18, 27, saikoro(16))
        Dim i As Integer
        For i = 1 To 52
            For Each emp As StatBlock In Me.stats
                With emp
                    If .Slot1 = i Then
                        .Slot18 = traits(i - 1)
                        Exit For
                    End If
                End With
            Next
        Next
    End Sub

    ''' <summary>スキルの説明文を組み立てる</summary>
    Private Sub BuildSkillDescriptions()
        Dim col As Collection = GameData.Index.GetSkills()
        Dim mgh As Collection
        Dim wza As String
        For Each itm As Section12Record In col
            Dim s As Section12Record = itm
            Dim tln As String = ""
            '-タイプ
            Select Case s.Category
                Case 0
                    If s.Group = 9 Then
                        tln = s.Name & "する"
                    ElseIf s.Ranged = 0 Then
                        tln = "近距離攻撃技。"
                    Else
                        tln = "遠距離攻撃技。"
                    End If
                Case 1
                    tln = "火属性魔法。"
                Case 2
                    tln = "水属性魔法。"
                Case 3
                    tln = "風属性魔法。"
                Case 4
                    tln = "土属性魔法。"
                Case 5
                    tln = "回復。"
                Case 6
                    tln = "補助技。"
            End Select
            '-消費sp
            If s.SpCost > 0 Then
                tln &= "消費SP" & s.SpCost & "。"
            End If
            '-効果範囲
            If s.Group = 9 Then
            ElseIf s.TargetSide = 0 Then
                tln += "対象:自分"
            ElseIf s.TargetSide = 1 Then
                If s.TargetRange = 0 Then
                    tln += "対象:味方単体"
                ElseIf s.TargetRange = 1 Then
                    tln += "対象:味方全体"
                End If
            Else
                If s.TargetRange = 0 Then
                    If s.Ranged = 0 Then
                        tln += "対象:敵単体"
                    Else
                        tln += "対象:敵単体"
                    End If
                ElseIf s.TargetRange = 1 Then
                    If s.Ranged = 0 Then
                        tln += "対象:敵全体"
                    Else
                        tln += "対象:敵全体"
                    End If
                ElseIf s.TargetRange = 2 Then
                    tln += "対象:敵前列"
                Else
                    If s.Ranged = 0 Then
                        tln += "対象:敵前後列"
                    Else
                        tln += "対象:敵前後列"
                    End If
                End If
            End If
            s = Nothing
            mgh = Me.GetSkillEffects(itm.Id)
            If mgh.Count > 0 Then
                For Each ces2 As StatsRecord In mgh
                    Dim oir As StatsRecord = ces2
                    wza = GameData.Progress.GetEffectName(oir.EffectKind)
                    Select Case oir.EffectKind
                        Case 17
                            If oir.SkillId = 44 Then
                                wza = "全体に65％で命中"
                            ElseIf oir.SkillId = 81 Then
                                wza = "何かが起こる"
                            End If
                        Case 16
                            wza &= "(成功率" & oir.Amount & "％)"
                        Case 1 To 9
                            '効果範囲
                            If oir.TargetSide = 0 Then
                                '味方
                                If oir.TargetRange = 0 Then
                                    wza = "単体" & wza & oir.Amount & "％"
                                ElseIf oir.TargetRange = 1 Then
                                    wza = "味方全体" & wza & oir.Amount & "％"
                                Else
                                    wza = "味方同列" & wza & oir.Amount & "％"
                                End If
                            Else
                                '敵
                                If oir.TargetRange = 0 Then
                                    wza = "単体" & wza & oir.Amount & "％"
                                ElseIf oir.TargetRange = 1 Then
                                    wza = "敵全体" & wza & oir.Amount & "％"
                                Else
                                    wza = "敵同列" & wza & oir.Amount & "％"
                                End If
                            End If
                            wza &= "(" & oir.Turns & "ターン継続)"
                    End Select
                Next
            End If
        Next
    End Sub

End Class
