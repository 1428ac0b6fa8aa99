Imports System.IO
Imports System.Text

''' <summary>
''' Stateless file helpers. All text is written as Shift_JIS.
''' </summary>
Public Class FileHelper

    ''' <summary>
    ''' テキストファイルの最終行に追加書き込みする
    ''' </summary>
    ''' <param name="FilePath">書き込むテキストファイル</param>
    ''' <param name="text">書き込むテキスト</param>
    ''' <remarks></remarks>
    Public Sub AppendText(ByVal FilePath As String, ByVal text As String)

        ' An existing file gets CRLF before the text, so each call starts a new line. A missing
        ' file is created without a leading line break.
        If System.IO.File.Exists(FilePath) = True Then

            Dim writer As System.IO.StreamWriter

            ' True opens the file for appending.
            writer = New System.IO.StreamWriter(FilePath, True, System.Text.Encoding.GetEncoding("shift_jis"))

            writer.Write(vbCrLf & text)

            '//閉じる
            writer.Close()

        Else

            WriteText(FilePath, text)

        End If

    End Sub

    ''' <summary>
    ''' テキストファイルを新規に書き込む
    ''' </summary>
    ''' <param name="FilePath">書き込むテキストファイル</param>
    ''' <param name="text">書き込むテキスト</param>
    ''' <remarks></remarks>
    Public Sub WriteText(ByVal FilePath As String, ByVal text As String)

        Dim objWrite As System.IO.StreamWriter

        ' False overwrites an existing file or creates a new one.
        objWrite = New System.IO.StreamWriter(FilePath, False, System.Text.Encoding.GetEncoding("shift_jis"))

        objWrite.Write(text)

        objWrite.Close()

    End Sub

    ''' <summary>
    ''' ファイルの削除
    ''' </summary>
    ''' <param name="FilePath">削除するファイル名</param>
    ''' <remarks></remarks>
    Public Sub DeleteFile(ByVal FilePath As String)

        ' File.Delete does not throw when the file is absent, but it does throw when the directory
        ' is missing.
        System.IO.File.Delete(FilePath)

    End Sub

    ''' <summary>
    ''' ファイルの存在有無
    ''' </summary>
    ''' <param name="FilePath">確認するファイル名</param>
    ''' <returns>存在する場合 True</returns>
    ''' <remarks></remarks>
    Public Function FileExists(ByVal FilePath As String) As Boolean

        Dim fExist As Boolean

        fExist = System.IO.File.Exists(FilePath)

        Return fExist

    End Function

    ''' <summary>
    ''' ディレクトリの存在有無
    ''' </summary>
    ''' <param name="directoryPath">確認するディレクトリ名</param>
    ''' <returns>存在する場合 True</returns>
    ''' <remarks></remarks>
    Public Function DirectoryExists(ByVal directoryPath As String) As Boolean

        Dim fExist As Boolean

        fExist = System.IO.Directory.Exists(directoryPath)

        Return fExist

    End Function

    ''' <summary>
    ''' ファイルサイズ取得
    ''' </summary>
    ''' <param name="FilePath">ファイル名</param>
    ''' <returns>ファイルサイズ</returns>
    ''' <remarks></remarks>
    Public Function GetFileSize(ByVal FilePath As String) As Long

        Dim Finfo As FileInfo

        Dim FSize As Long

        '//インスタンス作成
        Finfo = New FileInfo(FilePath)

        '//サイズを取得
        FSize = Finfo.Length

        Return FSize

    End Function

    ''' <summary>
    ''' バイナリ読み込み
    ''' </summary>
    ''' <param name="FilePath">ファイル名</param>
    ''' <param name="Size">ファイルサイズ</param>
    ''' <returns>ファイル内容を byte[] で返す</returns>
    ''' <remarks></remarks>
    Public Function ReadBytes(ByVal FilePath As String, ByVal Size As Long) As Byte()


        '//読み込み用ストリームを開く
        Dim Stream As FileStream = New FileStream(FilePath, FileMode.Open, FileAccess.Read)

        ' The buffer holds exactly Size bytes, and Size 0 gives an empty array. If the file is
        ' shorter than Size, the trailing bytes stay zero.
        Dim ret(CInt(Size - 1)) As Byte

        '//対象バイナリを読み込む
        Stream.Read(ret, 0, CInt(Size))

        '//ストリームを閉じる
        Stream.Close()

        Return ret


    End Function

    ''' <summary>
    ''' バイナリ読み込み
    ''' </summary>
    ''' <param name="FilePath">ファイル名</param>
    ''' <returns>ファイル内容を byte[] で返す</returns>
    ''' <remarks></remarks>
    Public Function ReadAllBytes(ByVal FilePath As String) As Byte()
        Dim Stream As FileStream = New FileStream(FilePath, FileMode.Open, FileAccess.Read)
        ' Length − 1 is the upper bound, so an empty file gives an empty array. Files over Integer
        ' range make CInt throw.
        Dim ret(CInt(Stream.Length - 1)) As Byte
        Stream.Read(ret, 0, CInt(Stream.Length))
        Stream.Close()
        Return ret
    End Function

    ''' <summary>
    ''' 作成日時取得
    ''' </summary>
    ''' <param name="FilePath">ファイル名</param>
    ''' <returns>作成日時(DateTime型)</returns>
    ''' <remarks></remarks>
    Public Function GetCreationTime(ByVal FilePath As String) As DateTime

        Dim CreateDate As DateTime
        ' The time is returned as local time.
        CreateDate = System.IO.File.GetCreationTime(FilePath)
        Return CreateDate

    End Function

    ''' <summary>
    ''' 更新日時取得
    ''' </summary>
    ''' <param name="FilePath">ファイル名</param>
    ''' <returns>更新日時(DateTime型)</returns>
    ''' <remarks></remarks>
    Public Function GetLastWriteTime(ByVal FilePath As String) As DateTime

        Dim WriteDate As DateTime
        WriteDate = System.IO.File.GetLastWriteTime(FilePath)
        Return WriteDate

    End Function

    ''' <summary>
    ''' 最終アクセス日時取得
    ''' </summary>
    ''' <param name="FilePath">ファイル名</param>
    ''' <returns>アクセス日時(DateTime型)</returns>
    ''' <remarks></remarks>
    Public Function GetLastAccessTime(ByVal FilePath As String) As DateTime

        Dim AccessDate As DateTime
        AccessDate = System.IO.File.GetLastAccessTime(FilePath)
        Return AccessDate

    End Function


End Class
