' Holds the program's shared objects as module fields, and offers two routines that use them.
' InitTables feeds the Table builder a fixed run of AddTable calls, each followed by that table's
' check, data and key columns. DrawVoyageReport paints three stacked panels into a PictureBox's
' existing image: player, current island and ship. It reads values from Text, Progress, Player,
' Master, CurrentVoyage and Index, draws backgrounds from Images, and writes the text through
' Calc.DrawText. InitTables needs Images to supply "check" at call time. DrawVoyageReport needs
' every object it reads to be filled in first.
Imports System.Drawing.Drawing2D

' テスト (tests/Voyage.Tests) から GameData を使えるように。
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Voyage.Tests")>

''' <summary>
''' As a Module, its members are shared and can be named without qualification, which is how the
''' methods below reach Images, Text, Master and the rest.
''' </summary>
Module GameData
    ''' <summary>
    ''' Unlike the fields below, Save is declared without New, so it stays Nothing until some other
    ''' code assigns it.
    ''' </summary>
    Public Save As Counter

    ''' <summary>
    ''' Each field declared with New gets its instance when the module is first touched, so these
    ''' objects exist before InitTables or DrawVoyageReport run.
    ''' </summary>
    Public Resources As New FileHelper
    '画像Bitmap
    Public Images As New ImageStore
    Public Books As New SoundBank
    'リスト
    Public Table As New TableBuilder
    ''' <summary>
    ''' Thumbnails is a second ImageStore instance, separate from Images. DrawVoyageReport and
    ''' InitTables take every image they use from Images, not from here.
    ''' </summary>
    Public Thumbnails As New ImageStore
    Public Sound As New GameSettings
    Public Player As New EquipmentManager
    Public Master As New CaveState

    Public CurrentVoyage As New Squad
    ''' <summary>
    ''' Inside this module, Text refers to this GameState field. DrawVoyageReport reads the player
    ''' name, turn, money and current island from it.
    ''' </summary>
    Public Text As New GameState
    Public Progress As New PartyRoster
    Public Index As New GameDataLoader

    '基本的なデータ
    Public Const PanelWidth As Integer = 320          'フォームの幅
    Public Const DefaultIndex As Integer = 0
    ''' <summary>
    ''' MainForm has no New, so it is Nothing until assigned elsewhere.
    ''' </summary>
    Public MainForm As Form

    Public Const FilePrefix As String = "krpe"   'ファイル接頭語
    Public Const TitleText As String = "王国見聞録"      '表示するゲーム名
    ''' <summary>
    ''' The order of calls matters here: every column call comes right after the AddTable it is
    ''' written under. Moving one below the next AddTable moves it into that table's group. The
    ''' check image is set once, before the first table.
    ''' </summary>
    Public Sub InitTables()
        'データベースの初期設定
        With Table
            ' The check image is fetched from Images at this moment, so whatever Images holds
            ' under "check" when InitTables runs is what is passed on.
            .SetCheckImage(Images.GetImage("check"), 20)
            .AddTable("ゲームデータ")
            .AddCheckColumn()
            ' The second column of the save-data table has an empty caption, a width of 25 and
            ' right alignment.
            .AddColumn("", 25, StringAlignment.Far)
            .AddColumn("プレイヤー名", 140, StringAlignment.Center)
            .AddColumn("プレイ方針", 100, StringAlignment.Center)
            .AddColumn("経過日", 80, StringAlignment.Far)
            .AddColumn("資金", 100, StringAlignment.Far)
            .AddColumn("現在地", 120, StringAlignment.Center)
            .AddColumn("仲間", 60, StringAlignment.Far)
            .AddColumn("アイテム数", 80, StringAlignment.Far)
            .AddColumn("記録日時", 180, StringAlignment.Far)
            .AddColumn("プレイ時間", 140, StringAlignment.Far)

            .AddTable("装備武器")
            .AddCheckColumn()
            .AddColumn("名前", 140, StringAlignment.Center)
            .AddColumn("攻撃", 90, StringAlignment.Far)
            .AddColumn("命中", 70, StringAlignment.Far)
            .AddColumn("会心", 50, StringAlignment.Far)
            .AddColumn("重量", 70, StringAlignment.Far)
            .AddColumn("スロット", 70, StringAlignment.Far)
            .AddColumn("値段", 70, StringAlignment.Far)
            ' AddKeyColumn takes only a name, with no width or alignment, unlike AddColumn.
            .AddKeyColumn("ID")
            .AddTable("装備鎧")
            .AddCheckColumn()
            .AddColumn("名前", 140, StringAlignment.Center)
            .AddColumn("防御", 90, StringAlignment.Far)
            .AddColumn("耐火", 40, StringAlignment.Center)
            .AddColumn("耐水", 40, StringAlignment.Center)
            .AddColumn("耐風", 40, StringAlignment.Center)
            .AddColumn("耐土", 40, StringAlignment.Center)
            .AddColumn("重量", 70, StringAlignment.Far)
            .AddColumn("スロット", 70, StringAlignment.Far)
            .AddColumn("値段", 70, StringAlignment.Far)
            .AddKeyColumn("ID")
            .AddTable("装備兜")
            .AddCheckColumn()
            .AddColumn("名前", 140, StringAlignment.Center)
            .AddColumn("防御", 90, StringAlignment.Far)
            .AddColumn("重量", 70, StringAlignment.Far)
            .AddColumn("スロット", 70, StringAlignment.Far)
            .AddColumn("値段", 70, StringAlignment.Far)
            .AddKeyColumn("ID")
            .AddTable("装備盾")
            .AddCheckColumn()
            .AddColumn("名前", 140, StringAlignment.Center)
            .AddColumn("回避", 70, StringAlignment.Far)
            .AddColumn("重量", 70, StringAlignment.Far)
            .AddColumn("スロット", 70, StringAlignment.Far)
            .AddColumn("値段", 70, StringAlignment.Far)
            .AddKeyColumn("ID")
            ' This shop table and the two that follow it (買い取り屋, 錬金可能アイテム) declare the same seven
            ' data columns with the same widths. A change to one layout is not carried over to the
            ' others.
            .AddTable("武器屋")
            .AddCheckColumn()
            .AddColumn("名前", 140, StringAlignment.Center)
            .AddColumn("種類", 80, StringAlignment.Center)
            .AddColumn("威力", 50, StringAlignment.Far)
            .AddColumn("命中", 50, StringAlignment.Far)
            .AddColumn("重量", 50, StringAlignment.Far)
            .AddColumn("スロット", 70, StringAlignment.Far)
            .AddColumn("値段", 70, StringAlignment.Far)
            .AddKeyColumn("ID")
            .AddTable("買い取り屋")
            .AddCheckColumn()
            .AddColumn("名前", 140, StringAlignment.Center)
            .AddColumn("種類", 80, StringAlignment.Center)
            .AddColumn("威力", 50, StringAlignment.Far)
            .AddColumn("命中", 50, StringAlignment.Far)
            .AddColumn("重量", 50, StringAlignment.Far)
            .AddColumn("スロット", 70, StringAlignment.Far)
            .AddColumn("値段", 70, StringAlignment.Far)
            .AddKeyColumn("ID")
            ' The shipyard table has the first eight columns of 船リスト below. 船リスト adds four 増加
            ' columns and has no check column.
            .AddTable("造船所")
            .AddCheckColumn()
            .AddColumn("名前", 140, StringAlignment.Center)
            .AddColumn("価格", 80, StringAlignment.Far)
            .AddColumn("耐久", 50, StringAlignment.Far)
            .AddColumn("大砲", 50, StringAlignment.Far)
            .AddColumn("必要船員", 80, StringAlignment.Far)
            .AddColumn("速度", 50, StringAlignment.Far)
            .AddColumn("操船", 50, StringAlignment.Far)
            .AddColumn("船室", 50, StringAlignment.Far)
            .AddKeyColumn("ID")
            ' The cannon table is the narrowest one, with three data columns whose widths add up
            ' to 190.
            .AddTable("大砲")
            .AddCheckColumn()
            .AddColumn("大砲", 100, StringAlignment.Center)
            .AddColumn("値段", 50, StringAlignment.Far)
            .AddColumn("威力", 40, StringAlignment.Far)
            .AddKeyColumn("ID")
            .AddTable("錬金可能アイテム")
            .AddCheckColumn()
            .AddColumn("名前", 140, StringAlignment.Center)
            .AddColumn("種類", 80, StringAlignment.Center)
            .AddColumn("威力", 50, StringAlignment.Far)
            .AddColumn("命中", 50, StringAlignment.Far)
            .AddColumn("重量", 50, StringAlignment.Far)
            .AddColumn("スロット", 70, StringAlignment.Far)
            .AddColumn("値段", 70, StringAlignment.Far)
            .AddKeyColumn("ID")
            .AddTable("錬金用アイテム")
            .AddCheckColumn()
            .AddColumn("名前", 140, StringAlignment.Center)
            .AddColumn("数量", 40, StringAlignment.Far)
            .AddKeyColumn("ID")
            .AddTable("ドック")
            .AddCheckColumn()
            .AddColumn("注文", 210, StringAlignment.Center)
            .AddColumn("費用", 70, StringAlignment.Far)
            .AddKeyColumn("ID")
            ' The member table carries the same six stat columns as 編成 and 仲間リスト, at the same
            ' widths: 体力 at 50 and the rest at 40.
            .AddTable("メンバー")
            .AddCheckColumn()
            .AddColumn("名前", 120, StringAlignment.Center)
            .AddColumn("職種", 100, StringAlignment.Center)
            .AddColumn("役職", 100, StringAlignment.Center)
            .AddColumn("性別", 40, StringAlignment.Center)
            .AddColumn("給料", 50, StringAlignment.Far)
            .AddColumn("LV", 40, StringAlignment.Far)
            .AddColumn("体力", 50, StringAlignment.Far)
            .AddColumn("筋力", 40, StringAlignment.Far)
            .AddColumn("敏捷", 40, StringAlignment.Far)
            .AddColumn("知性", 40, StringAlignment.Far)
            .AddColumn("精神", 40, StringAlignment.Far)
            .AddColumn("魅力", 40, StringAlignment.Far)
            .AddKeyColumn("ID")
            .AddTable("編成")
            .AddCheckColumn()
            .AddColumn("名前", 120, StringAlignment.Center)
            .AddColumn("LV", 40, StringAlignment.Far)
            .AddColumn("体力", 50, StringAlignment.Far)
            .AddColumn("筋力", 40, StringAlignment.Far)
            .AddColumn("敏捷", 40, StringAlignment.Far)
            .AddColumn("知性", 40, StringAlignment.Far)
            .AddColumn("精神", 40, StringAlignment.Far)
            .AddColumn("魅力", 40, StringAlignment.Far)
            .AddColumn("SP", 40, StringAlignment.Far)
            .AddKeyColumn("ID")
            ' Unlike the tables above it, this table has no AddCheckColumn call, so its first
            ' column is 名前. The same holds for every table from 島リスト through 交易ログ.
            .AddTable("洞窟探索メンバー")
            .AddColumn("名前", 120, StringAlignment.Center)
            .AddColumn("職種", 100, StringAlignment.Center)
            .AddKeyColumn("ID")
            ' Two investment tables follow. Both end with 投資金額 at width 80 before the ID key.
            .AddTable("商業投資")
            .AddCheckColumn()
            .AddColumn("特産品", 160, StringAlignment.Center)
            .AddColumn("値段", 50, StringAlignment.Far)
            .AddColumn("Lv", 50, StringAlignment.Far)
            .AddColumn("現在の生産量", 120, StringAlignment.Far)
            .AddColumn("投資後の生産量", 140, StringAlignment.Far)
            .AddColumn("倉庫", 50, StringAlignment.Far)
            .AddColumn("投資金額", 80, StringAlignment.Far)
            .AddKeyColumn("ID")

            .AddTable("新特産品")
            .AddCheckColumn()
            .AddColumn("特産品", 160, StringAlignment.Center)
            .AddColumn("分類", 80, StringAlignment.Center)
            .AddColumn("必要技術", 80, StringAlignment.Far)
            .AddColumn("値段", 50, StringAlignment.Far)
            .AddColumn("生産量", 50, StringAlignment.Far)
            .AddColumn("投資金額", 80, StringAlignment.Far)
            .AddKeyColumn("ID")

            .AddTable("装備アイテム")
            .AddCheckColumn()
            .AddColumn("名前", 140, StringAlignment.Center)
            .AddColumn("威力", 70, StringAlignment.Far)
            .AddColumn("重量", 70, StringAlignment.Far)
            .AddColumn("命中", 70, StringAlignment.Far)
            .AddKeyColumn("ID")

            .AddTable("洞窟")
            .AddCheckColumn()
            .AddColumn("洞窟", 120, StringAlignment.Center)
            .AddColumn("日数", 50, StringAlignment.Far)
            .AddColumn("費用", 60, StringAlignment.Far)
            .AddColumn("依頼品", 140, StringAlignment.Center)
            .AddKeyColumn("ID")

            .AddTable("船員")
            .AddCheckColumn()
            .AddColumn("役職", 100, StringAlignment.Center)
            .AddColumn("名前", 140, StringAlignment.Center)
            .AddColumn("説明", 400, StringAlignment.Near)
            .AddKeyColumn("ID")

            .AddTable("船役職")
            .AddCheckColumn()
            .AddColumn("名前", 140, StringAlignment.Center)
            .AddColumn("役職", 100, StringAlignment.Center)
            .AddColumn("適性", 50, StringAlignment.Far)
            .AddColumn("特性", 100, StringAlignment.Center)
            .AddKeyColumn("ID")

            .AddTable("技リスト")
            .AddCheckColumn()
            .AddColumn("技名", 120, StringAlignment.Center)
            .AddColumn("秘技書", 60, StringAlignment.Far)
            .AddColumn("説明", 300, StringAlignment.Near)
            .AddKeyColumn("ID")

            .AddTable("討伐依頼")
            .AddCheckColumn()
            .AddColumn("依頼内容", 200, StringAlignment.Center)
            .AddColumn("依頼者", 180, StringAlignment.Center)
            .AddKeyColumn("ID")



            ' The captions after 名前 appear in the same order as the labels on cells 0 to 6 in the
            ' island panel of DrawVoyageReport.
            .AddTable("島リスト")
            .AddColumn("名前", 120, StringAlignment.Center)
            .AddColumn("友好度", 60, StringAlignment.Far)
            .AddColumn("倉庫", 60, StringAlignment.Far)
            .AddColumn("動植物", 80, StringAlignment.Far)
            .AddColumn("食品加工", 80, StringAlignment.Far)
            .AddColumn("鉱物", 80, StringAlignment.Far)
            .AddColumn("宝飾品", 80, StringAlignment.Far)
            .AddColumn("金属加工", 80, StringAlignment.Far)
            .AddKeyColumn("ID")

            ' 船リスト repeats the shipyard columns and then adds the four 増加 columns, for twelve data
            ' columns in all.
            .AddTable("船リスト")
            .AddColumn("名前", 140, StringAlignment.Center)
            .AddColumn("価格", 80, StringAlignment.Far)
            .AddColumn("耐久", 50, StringAlignment.Far)
            .AddColumn("大砲", 50, StringAlignment.Far)
            .AddColumn("必要船員", 80, StringAlignment.Far)
            .AddColumn("速度", 50, StringAlignment.Far)
            .AddColumn("操船", 50, StringAlignment.Far)
            .AddColumn("船室", 50, StringAlignment.Far)
            .AddColumn("増加船員", 80, StringAlignment.Far)
            .AddColumn("増加食料", 80, StringAlignment.Far)
            .AddColumn("増加貨物", 80, StringAlignment.Far)
            .AddColumn("増加砲弾", 80, StringAlignment.Far)
            .AddKeyColumn("ID")
            ' The request list has no check column. Its two date columns are 70 wide and
            ' right-aligned.
            .AddTable("依頼リスト")
            .AddColumn("依頼内容", 200, StringAlignment.Center)
            .AddColumn("依頼者", 200, StringAlignment.Center)
            .AddColumn("受託日", 70, StringAlignment.Far)
            .AddColumn("達成日", 70, StringAlignment.Far)
            .AddColumn("依頼島", 140, StringAlignment.Center)
            .AddKeyColumn("ID")
            ' The item list is the only table given two key columns, ID and ItemID, added in that
            ' order.
            .AddTable("アイテムリスト")
            .AddColumn("名前", 140, StringAlignment.Center)
            .AddColumn("種類", 100, StringAlignment.Center)
            .AddColumn("威力", 50, StringAlignment.Far)
            .AddColumn("命中", 50, StringAlignment.Far)
            .AddColumn("重量", 50, StringAlignment.Far)
            .AddColumn("スロット", 70, StringAlignment.Far)
            .AddColumn("値段", 70, StringAlignment.Far)
            .AddColumn("数量", 50, StringAlignment.Far)
            .AddColumn("装備者", 140, StringAlignment.Center)
            .AddKeyColumn("ID")
            .AddKeyColumn("ItemID")

            ' This list drops 役職 from the member table and adds 出身 and 仲間 after the stats.
            .AddTable("仲間リスト")
            .AddColumn("名前", 120, StringAlignment.Center)
            .AddColumn("職種", 100, StringAlignment.Center)
            .AddColumn("性別", 40, StringAlignment.Center)

            .AddColumn("給料", 50, StringAlignment.Far)
            .AddColumn("LV", 40, StringAlignment.Far)
            .AddColumn("体力", 50, StringAlignment.Far)
            .AddColumn("筋力", 40, StringAlignment.Far)
            .AddColumn("敏捷", 40, StringAlignment.Far)
            .AddColumn("知性", 40, StringAlignment.Far)
            .AddColumn("精神", 40, StringAlignment.Far)
            .AddColumn("魅力", 40, StringAlignment.Far)

            .AddColumn("出身", 120, StringAlignment.Center)
            .AddColumn("仲間", 40, StringAlignment.Center)
            .AddKeyColumn("ID")

            .AddTable("特産品リスト")
            .AddColumn("名前", 140, StringAlignment.Center)
            .AddColumn("生産場所", 120, StringAlignment.Center)
            .AddColumn("生産量", 60, StringAlignment.Far)
            .AddColumn("投資回数", 80, StringAlignment.Far)
            .AddColumn("価格", 50, StringAlignment.Far)
            .AddColumn("倉庫量", 60, StringAlignment.Far)
            .AddColumn("技術種類", 80, StringAlignment.Center)
            .AddColumn("必要技術", 80, StringAlignment.Far)
            .AddKeyColumn("ID")

            ' The trade log keeps the 名前, 生産場所, 価格 and 技術種類 columns of 特産品リスト, and uses 売却量 in
            ' place of the stock figures.
            .AddTable("交易ログ")
            .AddColumn("名前", 140, StringAlignment.Center)
            .AddColumn("生産場所", 120, StringAlignment.Center)
            .AddColumn("売却量", 60, StringAlignment.Far)
            .AddColumn("価格", 50, StringAlignment.Far)
            .AddColumn("技術種類", 80, StringAlignment.Center)
            .AddKeyColumn("ID")

            .AddTable("洞窟アイテム")
            .AddCheckColumn()
            .AddColumn("アイテム名", 150, StringAlignment.Center)
            .AddColumn("種類", 100, StringAlignment.Center)
            .AddColumn("印", 180, StringAlignment.Near)
            .AddColumn("重さ", 40, StringAlignment.Far)
            .AddColumn("状態", 80, StringAlignment.Center)
            .AddKeyColumn("ID")

            .AddTable("円盤石使用")
            .AddCheckColumn()
            .AddColumn("円盤石", 150, StringAlignment.Center)
            .AddColumn("説明", 350, StringAlignment.Near)
            .AddKeyColumn("ID")

            .AddTable("識別アイテム")
            .AddCheckColumn()
            .AddColumn("アイテム名", 150, StringAlignment.Center)
            .AddColumn("種類", 80, StringAlignment.Center)
            .AddColumn("売値", 70, StringAlignment.Far)
            .AddColumn("鑑定料", 70, StringAlignment.Far)
            .AddKeyColumn("ID")

            .AddTable("入手アイテム")
            .AddCheckColumn()
            .AddColumn("アイテム名", 150, StringAlignment.Center)
            .AddColumn("種類", 100, StringAlignment.Center)
            .AddColumn("売値", 70, StringAlignment.Far)
            .AddColumn("印", 200, StringAlignment.Near)
            .AddKeyColumn("ID")

            .AddTable("修理アイテム")
            .AddCheckColumn()
            .AddColumn("アイテム名", 150, StringAlignment.Center)
            .AddColumn("種類", 80, StringAlignment.Center)
            .AddColumn("売値", 70, StringAlignment.Far)
            .AddColumn("料金", 70, StringAlignment.Far)
            .AddColumn("状態", 80, StringAlignment.Center)
            .AddColumn("印", 180, StringAlignment.Near)
            .AddKeyColumn("ID")

            ' The last table declared has two wide left-aligned text columns, 成功 and 失敗, each 200
            ' wide.
            .AddTable("計略")
            .AddCheckColumn()
            .AddColumn("計略", 150, StringAlignment.Center)
            .AddColumn("回数", 80, StringAlignment.Far)
            .AddColumn("成功率", 50, StringAlignment.Far)
            .AddColumn("成功", 200, StringAlignment.Near)
            .AddColumn("失敗", 200, StringAlignment.Near)
            .AddKeyColumn("ID")
        End With
    End Sub
    'ウィンドウ描画
    Public Sub DrawVoyageReport(ByVal target As PictureBox)
        ' The font is created outside the Using block. It is disposed by hand after the drawing
        ' ends.
        Dim textFont As New Font("MS UI Gothic", 14)
        ' The three panels share x 10 and width 300 and stack down the image. The player panel
        ' covers y 30 to 130, the island panel 160 to 310, and the ship panel 340 to 470, with 30
        ' px gaps between them.
        Dim playerRect As New Rectangle(10, 30, 300, 100)                    'プレイヤー
        Dim islandRect As New Rectangle(10, 160, 300, 150)                   '島
        Dim shipRect As New Rectangle(10, 340, 300, 130)                   '船
        ' target.Image must already hold a bitmap. The report is drawn into that image, not onto the
        ' control, so nothing shows until the Refresh at the end.
        Using g As Graphics = Graphics.FromImage(target.Image)
            ' Anti-aliasing is set once on this Graphics and holds for every draw in the block.
            g.SmoothingMode = SmoothingMode.AntiAlias
            '----------------------------------------------
            'プレイヤー情報
            g.DrawImage(Images.GetImage("出航"), playerRect.Left, playerRect.Top, playerRect, GraphicsUnit.Pixel)
            ' The background draw just before this line cuts 出航 at the panel's own position, so
            ' one full-size 出航 image lines up across all three panels. This overlay is cut from
            ' its image's top-left corner instead, so the overlay image only needs to be
            ' panel-sized.
            g.DrawImage(Images.GetImage("プレイヤー情報"), playerRect.Left, playerRect.Top, New Rectangle(0, 0, playerRect.Width, playerRect.Height), GraphicsUnit.Pixel)
            ' Each text box is placed by an offset from the panel's Left and Top. Moving
            ' playerRect moves all of these boxes with it.
            Calc.DrawText(g, Text.PlayerName, textFont, New RectangleF(playerRect.Left + 30, playerRect.Top + 10, 150, 30), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Calc.DrawText(g, CStr(Text.Turn), textFont, New RectangleF(playerRect.Left + 120, playerRect.Top + 10, 120, 30), Color.White, StringAlignment.Far, StringAlignment.Far, False)
            Calc.DrawText(g, CStr(Text.Money), textFont, New RectangleF(playerRect.Left + 20, playerRect.Top + 50, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            ' The figure shown is CountJoined plus one. For example, 3 joined gives "4".
            Calc.DrawText(g, CStr(Progress.CountJoined + 1), textFont, New RectangleF(playerRect.Left + 140, playerRect.Top + 50, 40, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Calc.DrawText(g, CStr(Progress.SumJoinedWages), textFont, New RectangleF(playerRect.Left + 210, playerRect.Top + 50, 70, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            ' The text is the current entry count over the maximum. For example, 12 and 30 give
            ' "12/30".
            Calc.DrawText(g, Player.GetEntryCount & "/" & Player.MaxEntryCount, textFont, New RectangleF(playerRect.Left + 20, playerRect.Top + 75, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Calc.DrawText(g, CStr(Player.GetSecretBooks), textFont, New RectangleF(playerRect.Left + 130, playerRect.Top + 75, 50, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)

            '----------------------------------------------
            '島リスト
            g.DrawImage(Images.GetImage("出航"), islandRect.Left, islandRect.Top, islandRect, GraphicsUnit.Pixel)
            ' The island overlay is drawn in the same way as the player overlay: its top-left
            ' 300x150 area is drawn at the panel's corner.
            g.DrawImage(Images.GetImage("島情報"), islandRect.Left, islandRect.Top, New Rectangle(0, 0, islandRect.Width, islandRect.Height), GraphicsUnit.Pixel)
            ' The island name comes from its own lookup, GetIslandName, and is not taken from the
            ' row built below.
            Calc.DrawText(g, Master.GetIslandName(Text.CurrentIsland), textFont, New RectangleF(islandRect.Left + 20, islandRect.Top + 10, 180, 30), Color.White, StringAlignment.Center, StringAlignment.Center, False)            '島名
            ' The With block calls BuildIslandInfoRow only once, so every .Cell read below comes
            ' from the same row.
            With Master.BuildIslandInfoRow(Text.CurrentIsland)
                Calc.DrawText(g, .Cell(0), textFont, New RectangleF(islandRect.Left + 220, islandRect.Top + 10, 50, 30), Color.White, StringAlignment.Near, StringAlignment.Far, False)    '友好度
                Calc.DrawText(g, .Cell(1), textFont, New RectangleF(islandRect.Left + 45, islandRect.Top + 50, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)      '倉庫
                Calc.DrawText(g, .Cell(2), textFont, New RectangleF(islandRect.Left + 125, islandRect.Top + 50, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)      '動植物
                Calc.DrawText(g, .Cell(3), textFont, New RectangleF(islandRect.Left + 205, islandRect.Top + 50, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)      '食品加工
                Calc.DrawText(g, .Cell(4), textFont, New RectangleF(islandRect.Left + 45, islandRect.Top + 70, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)      '鉱物
                Calc.DrawText(g, .Cell(5), textFont, New RectangleF(islandRect.Left + 125, islandRect.Top + 70, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)      '宝飾品
                Calc.DrawText(g, .Cell(6), textFont, New RectangleF(islandRect.Left + 205, islandRect.Top + 70, 50, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)      '金属加工
                ' Cells 7 to 11 give up to five icons spaced 60 px apart. With islandRect.Left = 10 they
                ' sit at x 16, 76, 136, 196 and 256, and the last 48 px icon ends at 304, inside
                ' the panel's right edge at 310. The x position comes from i, so a skipped cell
                ' leaves a gap instead of shifting later icons left.
                For i As Integer = 7 To 11
                    ' An empty cell is skipped before the numeric test.
                    If .Cell(i) = "" Then Continue For
                    ' Only text that IsNumeric accepts reaches CInt. IsNumeric also accepts
                    ' decimal text such as "2.5", and CInt rounds that to even, giving 2.
                    If IsNumeric(.Cell(i)) = False Then Continue For
                    ' The trade good record found by the cell's number supplies two things: its
                    ' Name picks the icon image, and its Id picks the stock count.
                    With Index.GetTradeGood(CInt(.Cell(i)))
                        ' Each icon is cut from the top-left 48x48 of its image. Its top sits at y
                        ' 258 (160 + 98), so its bottom at 306 stays inside the panel's bottom at
                        ' 310.
                        g.DrawImage(Images.GetImage(.Name), islandRect.Left + 6 + (i - 7) * 60, islandRect.Top + 98, New Rectangle(0, 0, 48, 48), GraphicsUnit.Pixel)
                        ' The stock count is drawn into the same 48x48 box as its icon, on top of
                        ' it.
                        Calc.DrawText(g, CStr(Master.GetStock(.Id)), textFont, New RectangleF(islandRect.Left + 6 + (i - 7) * 60, islandRect.Top + 98, 48, 48), Color.White, StringAlignment.Center, StringAlignment.Far, False)
                    End With
                Next
            End With

            '----------------------------------------------
            '船リスト
            g.DrawImage(Images.GetImage("出航"), shipRect.Left, shipRect.Top, shipRect, GraphicsUnit.Pixel)
            ' The ship overlay is cut from its image's origin at 300x130, matching shipRect's
            ' size.
            g.DrawImage(Images.GetImage("船情報"), shipRect.Left, shipRect.Top, New Rectangle(0, 0, shipRect.Width, shipRect.Height), GraphicsUnit.Pixel)
            ' The stats are read once here. Every ship figure below uses this single copy along
            ' with the type record.
            Dim stats As PlayerStats = CurrentVoyage.GetShipStats
            ' A ShipTypeId of zero or below means there is no ship. The panel then shows only the red
            ' message, and no ship record is looked up.
            If stats.ShipTypeId > 0 Then
                ' Ship figures below come from the record selected by ShipTypeId, combined with
                ' multipliers kept in the ship's PlayerStats.
                Dim shipType As ProfileRecord = Index.GetShipType(stats.ShipTypeId)
                ' The name is shown as the ship's own name followed by its type name in
                ' parentheses.
                Calc.DrawText(g, stats.ShipName & "(" & shipType.Name & ")", textFont, New RectangleF(shipRect.Left + 20, shipRect.Top + 10, 240, 30), Color.White, StringAlignment.Center, StringAlignment.Center, False)      '船名
                ' Speed is taken straight from the type record, with no room multiplier.
                Calc.DrawText(g, CStr(shipType.Speed), textFont, New RectangleF(shipRect.Left + 45, shipRect.Top + 50, 40, 20), Color.White, StringAlignment.Center, StringAlignment.Far, False)       '価格
                ' Handling also comes straight from the type record.
                Calc.DrawText(g, CStr(shipType.Handling), textFont, New RectangleF(shipRect.Left + 135, shipRect.Top + 50, 40, 20), Color.White, StringAlignment.Center, StringAlignment.Far, False)       '耐久
                ' Crew is shown as current over required, Durability over MaxDurability, with no multiplier,
                ' unlike the food, cargo, shot and consumption figures below.
                Calc.DrawText(g, stats.Durability & "/" & shipType.MaxDurability, textFont, New RectangleF(shipRect.Left + 215, shipRect.Top + 50, 80, 20), Color.White, StringAlignment.Center, StringAlignment.Far, False)        '船員
                ' & binds looser than *, so the capacity is multiplied before the text is joined.
                ' For example Crew = 40, CrewPerRoom = 100 and CrewRooms = 2 show "40/200".
                Calc.DrawText(g, stats.Crew & "/" & shipType.CrewPerRoom * stats.CrewRooms, textFont, New RectangleF(shipRect.Left + 30, shipRect.Top + 80, 80, 20), Color.White, StringAlignment.Center, StringAlignment.Far, False)  '食料



                ' A CannonId of zero or below draws "大砲なし" with a count of 0, but the cannon capacity
                ' MaxCannons is still shown.
                If stats.CannonId > 0 Then
                    ' The cannon record is looked up only when CannonId is positive, so GetCannon
                    ' is never called with zero or a negative id.
                    Dim cannon As Territory = Index.GetCannon(stats.CannonId)

                    ' The text is the cannon's name, a space, and then the count over the
                    ' capacity. For example, Cannons = 4 and MaxCannons = 6 end in "4/6".
                    Calc.DrawText(g, cannon.Name & " " & stats.Cannons & "/" & shipType.MaxCannons, textFont, New RectangleF(shipRect.Left + 135, shipRect.Top + 80, 160, 20), Color.White, StringAlignment.Near, StringAlignment.Far, False)   '大砲
                Else
                    ' The zero count here is a fixed part of the text and does not come from
                    ' stats.Cannons.
                    Calc.DrawText(g, "大砲なし 0/" & shipType.MaxCannons, textFont, New RectangleF(shipRect.Left + 135, shipRect.Top + 80, 160, 20), Color.White, StringAlignment.Near, StringAlignment.Far, False)   '大砲
                End If
                ' Cargo is TotalCargo over CargoPerRoom times CargoRooms. For example CargoPerRoom = 50 and
                ' CargoRooms = 3 give a limit of 150.
                Calc.DrawText(g, CurrentVoyage.TotalCargo & "/" & shipType.CargoPerRoom * stats.CargoRooms, textFont, New RectangleF(shipRect.Left + 25, shipRect.Top + 108, 100, 20), Color.White, StringAlignment.Center, StringAlignment.Far, False)  '船荷
                ' Shot capacity is ShotsPerRoom times ShotRooms, shown with no current amount. For
                ' example, 20 per room and 2 rooms show "40".
                Calc.DrawText(g, CStr(shipType.ShotsPerRoom * stats.ShotRooms), textFont, New RectangleF(shipRect.Left + 135, shipRect.Top + 108, 60, 20), Color.White, StringAlignment.Center, StringAlignment.Far, False)          '弾数
                ' The food figure is FoodPerRoom times FoodRooms. For example, 15 per room and 4
                ' rooms show "60".
                Calc.DrawText(g, CStr(shipType.FoodPerRoom * stats.FoodRooms), textFont, New RectangleF(shipRect.Left + 215, shipRect.Top + 108, 50, 20), Color.White, StringAlignment.Center, StringAlignment.Far, False)          '消費食料
            Else
                ' This red message sits in the same box as the ship name, so the no-ship panel
                ' uses the name's position.
                Calc.DrawText(g, "船がありません", textFont, New RectangleF(shipRect.Left + 20, shipRect.Top + 10, 240, 30), Color.Red, StringAlignment.Center, StringAlignment.Center, False)
            End If
            '----------------------------------------------
        End Using
        ' The Graphics object has already been released by End Using at this point. The font is
        ' released here, once every text draw is done.
        textFont.Dispose()
        ' Refresh makes the control repaint at once, so the new contents of target.Image show up
        ' as soon as this method returns.
        target.Refresh()
    End Sub
End Module
