''' <summary>
''' スキル (データ第12部)。行は "Id,Name,Level,Group,Category,TargetSide,TargetRange,Ranged,Reach,SpCost,Cost,CastTime,ChargeTurns,Power,EffectId" の順。
''' </summary>
Public Class Section12Record
    ''' <summary>
    ''' Parse fills these from columns 0 to 14 in declaration order, matching the column list in the
    ''' class summary. The integers are 0 and the name Nothing until then.
    ''' </summary>
    Private zId As Integer
    Private z名前 As String
    Private zレベル As Integer
    Private z系統 As Integer
    Private z属性 As Integer
    Private z対象側 As Integer
    Private z範囲 As Integer
    Private z遠隔 As Integer
    Private z射程 As Integer
    Private z消費SP As Integer
    Private z習得P As Integer
    Private z詠唱 As Integer
    Private zため As Integer
    Private z威力 As Integer
    Private z効果ID As Integer

    ''' <summary>
    ''' Leaves every field at its default, so Parse must run before the properties hold row data.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Needs at least 15 fields, and any more are ignored. A comma in the name shifts every later
    ''' column, so Level is read from the rest of the name, and CInt throws unless that part is
    ''' numeric.
    ''' </summary>
    Public Sub Parse(txの内容 As String)

        ' Assignments run in column order, so a failing CInt leaves the earlier fields from this
        ' row and the later ones from before.
        Dim mArr() As String = txの内容.Split(","c)
        zId = CInt(mArr(0))
        z名前 = mArr(1)
        zレベル = CInt(mArr(2))
        z系統 = CInt(mArr(3))
        z属性 = CInt(mArr(4))
        z対象側 = CInt(mArr(5))
        z範囲 = CInt(mArr(6))
        z遠隔 = CInt(mArr(7))
        z射程 = CInt(mArr(8))
        z消費SP = CInt(mArr(9))
        z習得P = CInt(mArr(10))
        z詠唱 = CInt(mArr(11))
        zため = CInt(mArr(12))
        z威力 = CInt(mArr(13))
        ' Column 14 is the last one read; a row ending ",120,3" gives Power 120 and EffectId 3.
        z効果ID = CInt(mArr(14))

    End Sub

    ''' <summary>スキルID</summary>
    ReadOnly Property Id() As Integer
        Get
            Return zId
        End Get
    End Property

    ''' <summary>スキル名</summary>
    ReadOnly Property Name() As String
        Get
            Return z名前
        End Get
    End Property

    ''' <summary>習得レベル (30 は船長の特別枠)</summary>
    ReadOnly Property Level() As Integer
        Get
            Return zレベル
        End Get
    End Property

    ''' <summary>系統 (種族・職業の番号)</summary>
    ReadOnly Property Group() As Integer
        Get
            Return z系統
        End Get
    End Property

    ''' <summary>属性 (0 物理、5 蘇生)</summary>
    ReadOnly Property Category() As Integer
        Get
            Return z属性
        End Get
    End Property

    ''' <summary>対象 (0 自分、1 味方、2 敵)</summary>
    ReadOnly Property TargetSide() As Integer
        Get
            Return z対象側
        End Get
    End Property

    ''' <summary>範囲 (0 個人、1 全体、2 列)</summary>
    ReadOnly Property TargetRange() As Integer
        Get
            Return z範囲
        End Get
    End Property

    ''' <summary>0 近接、1 遠隔</summary>
    ReadOnly Property Ranged() As Integer
        Get
            Return z遠隔
        End Get
    End Property

    ''' <summary>0 前列のみ、1 どこでも</summary>
    ReadOnly Property Reach() As Integer
        Get
            Return z射程
        End Get
    End Property

    ''' <summary>消費SP</summary>
    ReadOnly Property SpCost() As Integer
        Get
            Return z消費SP
        End Get
    End Property

    ''' <summary>習得に使うスキルポイント</summary>
    ReadOnly Property Cost() As Integer
        Get
            Return z習得P
        End Get
    End Property

    ''' <summary>詠唱時間 (0～49、0 は即時)</summary>
    ReadOnly Property CastTime() As Integer
        Get
            Return z詠唱
        End Get
    End Property

    ''' <summary>ためのターン数</summary>
    ReadOnly Property ChargeTurns() As Integer
        Get
            Return zため
        End Get
    End Property

    ''' <summary>威力</summary>
    ReadOnly Property Power() As Integer
        Get
            Return z威力
        End Get
    End Property

    ''' <summary>戦闘アニメーションID (第19部)</summary>
    ReadOnly Property EffectId() As Integer
        Get
            Return z効果ID
        End Get
    End Property

End Class
