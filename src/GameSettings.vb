Imports System.Xml.Linq

''' <summary>
''' setting.xml に保存する設定 (GameData.Sound)。値はすべて文字列で、キーは left, top, bgm, se,
''' autosave1, autosave2。
''' </summary>
Public Class GameSettings

    ''' <summary>
    ''' Each key becomes an XML element name in write, so a key that is not a valid XML name makes
    ''' write throw.
    ''' </summary>
    Private items As New Dictionary(Of String, String)
    ' read で渡されたパス。write は引数を取らないので、読めなかったときも覚えておく
    Private filePath As String = ""

    ''' <summary>
    ''' 設定値。ないキーは Nothing を返す (CInt/CBool は 0/False になる)。
    ''' </summary>
    Default Public Property Item(ByVal key As String) As String
        Get
            If items.ContainsKey(key) Then
                Return items(key)
            End If
            Return Nothing
        End Get
        Set(ByVal value As String)
            items(key) = value
        End Set
    End Property

    ''' <summary>
    ''' 設定ファイルを読み込む。ファイルがない、または壊れているときは False。
    ''' </summary>
    Public Function read(ByVal path As String) As Boolean
        filePath = path
        If System.IO.File.Exists(path) = False Then
            Return False
        End If
        Try
            Dim doc As XDocument = XDocument.Load(path)
            Dim loaded As New Dictionary(Of String, String)
            ' Only direct children of the root are read, and each becomes one key. If two elements
            ' share a name, the later one's value wins.
            For Each el As XElement In doc.Root.Elements()
                loaded(el.Name.LocalName) = el.Value
            Next
            ' 位置が数値でなければ読めなかったものとする (MainForm が CInt する)
            If Not (loaded.ContainsKey("left") AndAlso IsNumeric(loaded("left")) AndAlso loaded.ContainsKey("top") AndAlso IsNumeric(loaded("top"))) Then
                Return False
            End If
            For Each k As String In loaded.Keys
                items(k) = loaded(k)
            Next
            Return True
        Catch ex As Exception
            ' Any failure while loading or parsing returns False and leaves items exactly as it
            ' was.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' read で覚えたパスに書き込む。
    ''' </summary>
    Public Sub write()
        ' Does nothing until read has been called with a non-empty path.
        If filePath = "" Then Exit Sub
        Dim root As New XElement("setting")
        For Each k As String In items.Keys
            root.Add(New XElement(k, items(k)))
        Next
        Dim doc As New XDocument(New XDeclaration("1.0", "utf-8", "yes"), root)
        ' Rewrites the whole file from items. Exceptions from Save are not caught here.
        doc.Save(filePath)
    End Sub

End Class
