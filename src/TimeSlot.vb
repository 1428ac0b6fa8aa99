''' <summary>
''' 洞窟のフロアに置かれたもの（階段・宝箱・アイテム・罠）。DungeonMap の ItemList の要素。
''' </summary>
Public Class TimeSlot
    ''' <summary>アイテムの種類（CaveScreen・DungeonMap・ItemTradeScreen で共通の値）</summary>
    Public Enum SlotCategory
        Medicine = 1    '薬（食料は CaveScreen.FoodKind と同じ値: ca食料(値 - 1)）
        Meat = 2        '肉
        Fruit = 3       '果物
        Herb = 4        '薬草
        Weapon = 5      '武器
        Armor = 6       '防具
        Shield = 7      '盾
        Helmet = 8      '兜・帽子
        Treasure = 9    '売却アイテム
        Material = 10   '鉱石
        DiskStone = 11  '円盤石
        SecretBook = 12 '秘技書
        KeyItem = 13    '重要アイテム
    End Enum
    ''' <summary>置かれているものの種類</summary>
    Public Enum SlotMode
        Null = 0
        アイテム = 1
        宝箱 = 2
        罠 = 3
        階段 = 4
    End Enum

    ''' <summary>ID</summary>
    Public Id As Integer
    ''' <summary>行</summary>
    Public Row As Integer
    ''' <summary>列</summary>
    Public Column As Integer
    ''' <summary>中身（アイテムの通し番号、罠の種類）。開けた宝箱は 0</summary>
    Public Content As Integer
    Public Mode As SlotMode
    Public Category As SlotCategory

    Public Sub New(ByVal id As Integer, ByVal row As Integer, ByVal col As Integer, ByVal mode As SlotMode, ByVal category As SlotCategory, ByVal value As Integer)
        Me.Id = id
        Me.Row = row
        Me.Column = col
        Me.Mode = mode
        Me.Category = category
        Me.Content = value
    End Sub

    ''' <summary>宝箱を開ける（中身は一度だけ）</summary>
    Public Sub OpenBox()
        Me.Content = 0
    End Sub
End Class
