''' <summary>
''' プレイ時間 (GameState が持つ)。セーブのたびに前回からの秒数を足し、表示用の文字列を返す。
''' </summary>
Public Class PlayTimer

    ' 合計プレイ時間(秒)
    Private totalSeconds As Long = 0

    ''' <summary>新しいゲーム: 0 秒から</summary>
    Public Sub Reset()
        ' Keeps a running total of play seconds that is restored from, and saved as, a plain
        ' number string.
        totalSeconds = 0
    End Sub

    ''' <summary>セーブデータの文字列 (SaveText) から戻す</summary>
    Public Sub Restore(ByVal text As String)
        If IsNumeric(text) Then
            totalSeconds = CLng(text)
        Else
            totalSeconds = 0
        End If
    End Sub

    ''' <summary>秒数を足して、表示用の "h時間mm分ss秒" を返す</summary>
    Public Function AddAndFormat(ByVal seconds As Long) As String
        If seconds > 0 Then totalSeconds += seconds
        ' 3725 seconds formats as 1時間02分05秒. Hours are neither padded nor capped, and zero or
        ' negative input only reformats the total.
        Return String.Format("{0}時間{1:00}分{2:00}秒", totalSeconds \ 3600, (totalSeconds \ 60) Mod 60, totalSeconds Mod 60)
    End Function

    ''' <summary>セーブする文字列 (合計秒数)</summary>
    Public ReadOnly Property SaveText As String
        Get
            Return CStr(totalSeconds)
        End Get
    End Property

End Class
