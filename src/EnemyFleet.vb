''' <summary>
''' 海戦の相手の海賊船 (データ第14部から作る)。
''' </summary>
Public Class EnemyFleet
    ''' <summary>海賊ID</summary>
    Public Property Id As Integer
    ''' <summary>大砲ID</summary>
    Public Property CannonId As Integer
    ''' <summary>一斉射撃の門数</summary>
    Public Property Cannons As Integer
    ''' <summary>船員数</summary>
    Public Property Crew As Integer
    ''' <summary>砲弾数</summary>
    Public Property Shots As Integer
    Public Property GunnerySkill As Integer
    ''' <summary>白兵戦の強さ</summary>
    Public Property BoardingSkill As Integer
    ''' <summary>船体の耐久</summary>
    Public Property Durability As Integer
    ''' <summary>大砲のレベル</summary>
    Public Property CannonPower As Integer
    ''' <summary>船体の最大耐久</summary>
    Public Property Handling As Integer
    Public Property Level As Integer
    ''' <summary>船種ID</summary>
    Public Property ShipTypeId As Integer
    Public Property InjuredCrew As Integer
    ''' <summary>船名</summary>
    Public Property Name As String

    ''' <summary>
    ''' Only Name is set here; Id, the counts, the skills and every other numeric property keep the
    ''' Integer default of 0 until the caller assigns them, so a fleet that is never filled in reads
    ''' Cannons, Crew and Shots as 0.
    ''' </summary>
    Public Sub New(ByVal キー As String, ByVal 船名 As String)
        Name = 船名
    End Sub
End Class
