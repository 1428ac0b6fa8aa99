''' <summary>
''' 名前で呼ぶ効果音と BGM (GameData.Books)。SoundLoader が音データを登録し、各画面が名前で鳴らす。
''' 音の出力は ENGINE (外部の装置) の仕事なので、ここでは何を鳴らしているかと音量だけを持ち、
''' 聞こえる音は出さない。
''' </summary>
Public Class SoundBank

    ''' <summary>
    ''' Once は効果音 (一回だけ、重ねて鳴る)、Loop は BGM (繰り返し、一曲だけ)。
    ''' </summary>
    Public Enum PlayMode
        Once
        [Loop]
    End Enum

    Private sounds As New Dictionary(Of String, Byte())
    Private modes As New Dictionary(Of String, PlayMode)

    ' 今鳴っている BGM の名前 ("" は無音)
    Private currentBgm As String = ""
    ' 最後に鳴らした効果音の名前
    Private lastSe As String = ""

    Private bgmVol As Integer = 50
    Private seVol As Integer = 50

    ''' <summary>
    ''' 音を名前で登録する。同じ名前はあとから登録したものに置き換える。
    ''' </summary>
    Public Sub AddSound(ByVal name As String, ByVal data() As Byte, ByVal mode As PlayMode, ByVal loopLength As Integer)
        sounds(name) = data
        modes(name) = mode
    End Sub

    ''' <summary>
    ''' 名前の音を鳴らす。Loop の音は BGM を入れ替え (同じ曲が鳴っていればそのまま)、Once の音は
    ''' 効果音として鳴らす。登録されていない名前 ("エンディング" や "") は何もしない。
    ''' </summary>
    Public Sub Play(ByVal name As String)
        If name Is Nothing OrElse sounds.ContainsKey(name) = False Then Exit Sub
        If modes(name) = PlayMode.Loop Then
            If currentBgm = name Then Exit Sub
            currentBgm = name
        Else
            lastSe = name
        End If
    End Sub

    ''' <summary>
    ''' BGM の音量 (0～100)。すぐに反映する。
    ''' </summary>
    Public Property BgmVolume As Integer
        Get
            Return bgmVol
        End Get
        Set(ByVal value As Integer)
            bgmVol = Math.Max(0, Math.Min(100, value))
        End Set
    End Property

    ''' <summary>
    ''' 効果音の音量 (0～100)。
    ''' </summary>
    Public Property SeVolume As Integer
        Get
            Return seVol
        End Get
        Set(ByVal value As Integer)
            seVol = Math.Max(0, Math.Min(100, value))
        End Set
    End Property

    ''' <summary>
    ''' すべての音を止める (タイトルに戻る前)。登録した音は残す。
    ''' </summary>
    Public Sub Reset()
        currentBgm = ""
        lastSe = ""
    End Sub

End Class
