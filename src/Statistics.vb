''' <summary>
''' 洞窟のフロアの 1 セル。DungeonMap の MANRobList の要素。
''' </summary>
Public Class Statistics
    Public Enum StatisticKind
        Index = 1      'セル番号
        Floor = 2      '床タイル（0 = 通れない）
        Passed = 3     '通過済み
        TrapFound = 4  '罠を見つけた
        Mapped = 5     'マッピング済み
    End Enum

    ''' <summary>セル番号</summary>
    Public First As Integer
    ''' <summary>行</summary>
    Public Second As Integer
    ''' <summary>列</summary>
    Public Third As Integer
    ''' <summary>床タイル</summary>
    Public Primary As Integer
    ''' <summary>通過済み（0 = まだ）</summary>
    Public Override As Integer
    ''' <summary>罠を見つけた</summary>
    Private TrapFound As Integer
    ''' <summary>マッピング済み</summary>
    Public QuaternaryEnabled As Boolean

    Public Sub New(ByVal index As Integer, ByVal row As Integer, ByVal col As Integer)
        Me.First = index
        Me.Second = row
        Me.Third = col
    End Sub

    Public Function GetStatistic(ByVal kind As StatisticKind) As Integer
        Select Case kind
            Case StatisticKind.Index
                Return Me.First
            Case StatisticKind.Floor
                Return Me.Primary
            Case StatisticKind.Passed
                Return Me.Override
            Case StatisticKind.TrapFound
                Return Me.TrapFound
            Case StatisticKind.Mapped
                Return If(Me.QuaternaryEnabled, 1, 0)
        End Select
        Return 0
    End Function

    Public Sub SetStatistic(ByVal kind As StatisticKind, ByVal value As Integer)
        Select Case kind
            Case StatisticKind.Index
                Me.First = value
            Case StatisticKind.Floor
                Me.Primary = value
            Case StatisticKind.Passed
                Me.Override = value
            Case StatisticKind.TrapFound
                Me.TrapFound = value
            Case StatisticKind.Mapped
                Me.QuaternaryEnabled = (value <> 0)
        End Select
    End Sub
End Class
