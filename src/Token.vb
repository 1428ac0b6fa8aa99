''' <summary>
''' 洞窟のモンスター（DungeonMap の MonList の要素）。
''' </summary>
Public Class Token
    ''' <summary>モンスター番号</summary>
    Public ID As Integer
    ''' <summary>列</summary>
    Public Column As Integer
    ''' <summary>行</summary>
    Public Row As Integer
    ''' <summary>向き</summary>
    Public Direction As Integer
    ''' <summary>眠りのターン数</summary>
    Public SleepTurns As Integer

    Public Sub New(ByVal id As Integer)
        Me.ID = id
    End Sub
End Class
