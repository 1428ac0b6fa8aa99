''' <summary>
''' 洞窟のモンスター（DungeonMap の MonList の要素）。
''' </summary>
Public Class Token
    ''' <summary>モンスター番号</summary>
    Public ID As Integer
    ''' <summary>列</summary>
    Public Primary As Integer
    ''' <summary>行</summary>
    Public Secondary As Integer
    ''' <summary>向き</summary>
    Public Phase As Integer
    ''' <summary>眠りのターン数</summary>
    Public Amount As Integer

    Public Sub New(ByVal id As Integer)
        Me.ID = id
    End Sub
End Class
