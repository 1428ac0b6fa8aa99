''' <summary>
''' 洞窟のフロアの 1 セル。DungeonMap の MANCellList の要素。
''' </summary>
Public Class Statistics
    ''' <summary>
    ''' Selectors for GetStatistic and SetStatistic; the values start at 1. Row and Column have no
    ''' selector, so they change only through their fields.
    ''' </summary>
    Public Enum StatisticKind
        Index = 1      'セル番号
        Floor = 2      '床タイル（0 = 通れない）
        Passed = 3     '通過済み
        TrapFound = 4  '罠を見つけた
        Mapped = 5     'マッピング済み
    End Enum

    ''' <summary>セル番号</summary>
    Public Index As Integer
    ''' <summary>行</summary>
    Public Row As Integer
    ''' <summary>列</summary>
    Public Column As Integer
    ''' <summary>床タイル</summary>
    Public Floor As Integer
    ''' <summary>通過済み（0 = まだ）</summary>
    Public Passed As Integer
    ''' <summary>罠を見つけた</summary>
    Private TrapFound As Integer
    ''' <summary>マッピング済み</summary>
    Public Mapped As Boolean

    Public Sub New(ByVal index As Integer, ByVal row As Integer, ByVal col As Integer)
        Me.Index = index
        Me.Row = row
        Me.Column = col
    End Sub

    ''' <summary>
    ''' Reads one field by kind. Mapped comes back as 1 or 0, and a kind outside the enum returns 0.
    ''' </summary>
    Public Function GetStatistic(ByVal kind As StatisticKind) As Integer
        Select Case kind
            Case StatisticKind.Index
                Return Me.Index
            Case StatisticKind.Floor
                Return Me.Floor
            Case StatisticKind.Passed
                Return Me.Passed
            Case StatisticKind.TrapFound
                Return Me.TrapFound
            Case StatisticKind.Mapped
                Return If(Me.Mapped, 1, 0)
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Counterpart of GetStatistic: any non-zero value sets Mapped, so 5 stores True and reads back
    ''' as 1. An unknown kind is ignored. TrapFound is private, so this method and GetStatistic are
    ''' the only way to reach it from outside.
    ''' </summary>
    Public Sub SetStatistic(ByVal kind As StatisticKind, ByVal value As Integer)
        Select Case kind
            Case StatisticKind.Index
                Me.Index = value
            Case StatisticKind.Floor
                Me.Floor = value
            Case StatisticKind.Passed
                Me.Passed = value
            Case StatisticKind.TrapFound
                Me.TrapFound = value
            Case StatisticKind.Mapped
                Me.Mapped = (value <> 0)
        End Select
    End Sub
End Class
