''' <summary>
''' リストの表の定義 (GameData.Table)。GameData.InitTables で表と列を作り、
''' リスト (ItemListBox) と確認ダイアログが GetColumns で列を読む。
''' </summary>
Public Class TableBuilder
    ''' <summary>列の種類。チェック列、表示する列、隠れたキー列。</summary>
    Public Enum ColumnKind
        ''' <summary>
        ''' Check columns come from AddCheckColumn, Data from AddColumn and Key from AddKeyColumn.
        ''' </summary>
        Check
        Data
        Key
    End Enum

    ''' <summary>表の一列。</summary>
    Public Class Column
        Public Name As String
        Public Width As Integer
        Public Align As StringAlignment
        Public Kind As ColumnKind

        Public Sub New(ByVal name As String, ByVal width As Integer, ByVal align As StringAlignment, ByVal kind As ColumnKind)
            Me.Name = name
            Me.Width = width
            Me.Align = align
            Me.Kind = kind
        End Sub
    End Class

    ''' <summary>
    ''' Tables are kept by name. current points at the list made by the last AddTable, so columns go
    ''' only to that table. Before any AddTable, current is Nothing, so AddTable must come first.
    ''' </summary>
    Private tables As New Dictionary(Of String, List(Of Column))
    Private current As List(Of Column)

    ''' <summary>チェック列に描く画像。</summary>
    Public CheckImage As Bitmap
    ''' <summary>チェック列の幅 (画像の大きさ)。</summary>
    Private CheckSize As Integer = 20

    ''' <summary>
    ''' Only check columns added after this call take the new size. Existing check columns keep the
    ''' width they were made with.
    ''' </summary>
    Public Sub SetCheckImage(ByVal img As Bitmap, ByVal size As Integer)
        Me.CheckImage = img
        Me.CheckSize = size
    End Sub

    ''' <summary>表を作る。続く列はこの表に足される。</summary>
    Public Sub AddTable(ByVal name As String)
        current = New List(Of Column)
        ' Reusing a name replaces that table with a new empty list, and later columns go to the
        ' new list.
        tables(name) = current
    End Sub

    ''' <summary>チェック列 (いつも先頭、セルは 0)。</summary>
    Public Sub AddCheckColumn()
        current.Add(New Column("", CheckSize, StringAlignment.Center, ColumnKind.Check))
    End Sub

    Public Sub AddColumn(ByVal header As String, ByVal width As Integer, ByVal align As StringAlignment)
        current.Add(New Column(header, width, align, ColumnKind.Data))
    End Sub

    ''' <summary>表示しないキー列 ("ID" など、表の最後)。</summary>
    Public Sub AddKeyColumn(ByVal name As String)
        current.Add(New Column(name, 0, StringAlignment.Near, ColumnKind.Key))
    End Sub

    ''' <summary>表の列の並び。無い表は空の並び。</summary>
    Public Function GetColumns(ByVal name As String) As List(Of Column)
        ' An unknown or Nothing name gives a fresh empty list, so adding to it creates no table. A
        ' known name returns the stored list itself, so a caller's changes affect the table.
        If name IsNot Nothing AndAlso tables.ContainsKey(name) Then Return tables(name)
        Return New List(Of Column)
    End Function
End Class
