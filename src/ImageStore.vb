''' <summary>
''' 名前で引く画像の置き場 (GameData.Images)。返す Bitmap は共有なので呼び出し側は破棄しない。
''' 登録の無い名前には透明な仮の画像を返す (名前の多くはデータから来るため)。
''' </summary>
Public Class ImageStore
    ''' <summary>登録の無い名前に返す仮の画像の大きさ。</summary>
    Private Const PlaceholderSize As Integer = 48

    Private images As New Dictionary(Of String, Bitmap)

    ''' <summary>画像を名前で登録する (同じ名前は置き換え)。</summary>
    Public Sub AddImage(ByVal name As String, ByVal img As Bitmap)
        If name Is Nothing Then name = ""
        images(name) = img
    End Sub

    ''' <summary>名前の画像。無ければ透明の仮画像を作って登録し、それを返す。</summary>
    Public Function GetImage(ByVal name As String) As Bitmap
        ' Nothing and "" share one entry.
        If name Is Nothing Then name = ""
        Dim img As Bitmap = Nothing
        If images.TryGetValue(name, img) AndAlso img IsNot Nothing Then Return img
        ' A missing or Nothing entry gets a transparent 48×48 ARGB bitmap. It is cached under that
        ' name, so later calls return the same bitmap and GetImageSize reports 48×48 until
        ' AddImage replaces it.
        img = New Bitmap(PlaceholderSize, PlaceholderSize, Imaging.PixelFormat.Format32bppArgb)
        images(name) = img
        Return img
    End Function

    ''' <summary>名前の画像の大きさ。</summary>
    Public Function GetImageSize(ByVal name As String) As Size
        Return GetImage(name).Size
    End Function
End Class
