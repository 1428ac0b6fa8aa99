''' <summary>
''' 戦闘の行動順の一件。BattleScreen が "ID" &amp; Id をキーにして持つ。
''' </summary>
Public Class TurnEntry
    ''' <summary>行動番号</summary>
    Public Property Id As Integer
    ''' <summary>行動者のID</summary>
    Public Property ActorId As Integer
    ''' <summary>詠唱中のスキルID</summary>
    Public Property SkillId As Integer
    ''' <summary>詠唱中のスキルの対象</summary>
    Public Property TargetId As Integer
    ''' <summary>先制値 (100 で行動)</summary>
    Public Property Initiative As Double
    ''' <summary>詠唱中の行動</summary>
    Public Property IsCasting As Boolean
    ''' <summary>敵の行動</summary>
    Public Property IsEnemy As Boolean
End Class
