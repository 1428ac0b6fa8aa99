' Runs a shop screen painted onto one PictureBox bitmap that covers the owner form, with a return
' button, a buy button and an item list added to it as child controls. The constructor paints the
' backdrop and shop picture once, and Show must follow it to fill the list, draw the voyage report
' and enable the screen. Pointing at a row draws that item's equipable-jobs text in detailArea,
' and leaving the list redraws the detail for selectedId, the state shared by selection, detail
' drawing and buying. Buying adds the item, subtracts twice BasePrice and redraws list, detail and
' report, while the return button disables the screen and raises Dismissed.
Partial Public Class ShopView

	''' <summary>モニタ下部（所持数）描画</summary>
	Private Sub DrawStatus()
		Dim status_font As New Drawing.Font("MS UI Gothic", 14)

		Using outbuf As Drawing.Graphics = Drawing.Graphics.FromImage(Me.Disp.Image)

			' The shop picture sits at x 320, so source x 20 lands on screen x 340; this restores
			' the strip under the status text and erases the previous count before new text is
			' drawn.
			outbuf.DrawImage(GameData.Images.GetImage("武器屋"), 340, 530, New Drawing.Rectangle(20, 530, 400, 40), Drawing.GraphicsUnit.Pixel)
			' Only equality with the maximum gives the yellow warning; every other count gets the
			' black normal line.
			If GameData.Player.GetEntryCount() = GameData.Player.MaxEntryCount() Then
				Calc.DrawText(outbuf, "所持アイテムが限界です(" & GameData.Player.MaxEntryCount() & "個)", status_font, New Drawing.RectangleF(340, 530, 400, 40), Drawing.Color.Yellow, Drawing.StringAlignment.Near, Drawing.StringAlignment.Near, False)
			Else
				Calc.DrawText(outbuf, "所持アイテム" & GameData.Player.GetEntryCount() & "個(最大" & GameData.Player.MaxEntryCount() & "個)", status_font, New Drawing.RectangleF(340, 530, 400, 40), Drawing.Color.Black, Drawing.StringAlignment.Near, Drawing.StringAlignment.Near, False)
			End If
		End Using
		status_font.Dispose()

		' The bitmap is changed in place, so Refresh is what makes the new drawing appear.
		Disp.Refresh()
	End Sub

	''' <summary>アイテムリスト展開</summary>
	Private Sub LoadItems()
		Dim itemRecords As Collection = GameData.Index.GetItems()
		Dim row As Row
		Dim rows As New ArrayList

		For Each item As ShipRecord In itemRecords
			With item
				' Only records with Rank 1 and Category of 14 or less are listed.
				If .Rank = 1 AndAlso .Category <= 14 Then
					row = New Row(8)
					row.SetCell(0, 0)
					row.SetCell(1, .Name)
					row.SetCell(2, GameData.Player.GetCategoryName(.Category))
					row.SetCell(3, .Power)
					row.SetCell(4, .Accuracy)
					row.SetCell(5, .Weight)
					row.SetCell(6, .SlotCount)
					' The price is always twice BasePrice, the same formula that
					' OnSelectionChanged checks and OnBuy charges; a BasePrice of 150 lists as
					' 300.
					row.SetCell(7, .BasePrice * 2)										'購入価格
					' Column 7 is coloured red when GameData.Text.Money is below the price. The row
					' still stays in the list.
					If GameData.Text.Money < .BasePrice * 2 Then row.SetColor(7, "ff0000")			'買えないカラー
					' Handlers read this ID back through GetValue(index, "ID").
					row.SetCell(8, .Id)
					rows.Add(row)
				End If
			End With
		Next
		' SetItems is called only when at least one record qualifies.
		If rows.Count > 0 Then
			cList.SetItems(GameData.Table.GetColumns("武器屋"), rows)
		End If
		' The status strip is redrawn even when no rows qualify.
		Me.DrawStatus()
	End Sub

	''' <summary>アイテム詳細描画</summary>
	Private Sub DrawItemDetail(ByVal itemId As Integer)
		Using outbuf As Drawing.Graphics = Drawing.Graphics.FromImage(Disp.Image)
			' Restores detailArea from the matching region of the shop picture; with detailArea
			' (25, 300, 560, 220) this repaints a 560x220 block at screen (345, 300).
			outbuf.DrawImage(GameData.Images.GetImage("武器屋"), 320 + detailArea.Left, 0 + Me.detailArea.Top, New Drawing.Rectangle(Me.detailArea.Left, Me.detailArea.Top, Me.detailArea.Width, Me.detailArea.Height), Drawing.GraphicsUnit.Pixel)

			' An itemId of 0, as after buying or unchecking, only clears the area and draws no
			' text.
			If itemId > 0 Then
				With GameData.Index.GetItem(itemId)
					'<font style------------------------------------------------------------------------------------------------------------->
					Dim list_text_font As New Drawing.Font("MS UI Gothic", 14)

					'<描画------------------------------------------------------------------------------------------------------------------>
					Calc.DrawText(outbuf, GameData.Player.GetEquipableJobs(.Category), list_text_font, New Drawing.RectangleF(320 + Me.detailArea.Left, 0 + Me.detailArea.Top, detailArea.Width, detailArea.Height), Drawing.Color.White, Drawing.StringAlignment.Near, Drawing.StringAlignment.Near, False)
					'<dispose--------------------------------------------------------------------------------------------------------------->
					list_text_font.Dispose()
				End With
			End If
		End Using

		Disp.Refresh()
	End Sub

	''' <summary>コンストラクタ</summary>
	Public Sub New(ByRef owner As System.Windows.Forms.Form)
		MyBase.New()

		Me.Disp = New System.Windows.Forms.PictureBox
		' The canvas matches the owner's size so the picture box covers the whole form.
		Dim canvas As New Drawing.Bitmap(owner.Width, owner.Height)
		Using g As Drawing.Graphics = Drawing.Graphics.FromImage(canvas)
			g.DrawImage(GameData.Images.GetImage("出航"), 0, 0, New Drawing.Rectangle(0, 0, canvas.Width, canvas.Height), Drawing.GraphicsUnit.Pixel)
			' The shop picture fills an 800x600 area starting at x 320, which the other drawing
			' offsets on this screen assume.
			g.DrawImage(GameData.Images.GetImage("武器屋"), 320, 0, New Drawing.Rectangle(0, 0, 800, 600), Drawing.GraphicsUnit.Pixel)
		End Using
		With Me.Disp
			.Location = New Drawing.Point(0, 0)
			.Size = New Drawing.Size(owner.Width, owner.Height)
			.Image = canvas
			' Clicks are ignored until Show enables the screen.
			.Enabled = False
			.Visible = True
		End With
		owner.Controls.Add(Me.Disp)

		'港に戻る
		Me.cPort = New ActionButton(New Drawing.Point(965, 602), New Drawing.Size(150, 25))
		With Me.cPort
			.FontSize = 14
			.SetBackground(Me.Disp.Image)
			.Caption = "港に戻る"
		End With
		Me.Disp.Controls.Add(Me.cPort)

		'購入
		Me.cBuy = New ActionButton(New Drawing.Point(965, 562), New Drawing.Size(150, 25))
		With Me.cBuy
			.FontSize = 14
			.SetBackground(Me.Disp.Image)
			.Caption = "購入"
			' Buy stays disabled until a row is chosen.
			.Active = False
		End With
		Me.Disp.Controls.Add(Me.cBuy)

		'アイテムリスト
		Me.cList = New ItemListBox(New Drawing.Point(345, 25), Me.Disp.Image, False)
		With Me.cList
			.VisibleRows = 12
			.SetScrollImage(GameData.Images.GetImage("スクロール"))
		End With
		Me.Disp.Controls.Add(Me.cList)

		' The detail text goes under the list, above the status strip at y 530.
		Me.detailArea = New Drawing.Rectangle(25, 300, 560, 220)
	End Sub

	''' <summary>メニュー表示</summary>
	Public Sub Show()
		' The list and status are rebuilt on every Show, so money and held counts changed since
		' the last visit are reflected.
		LoadItems()
		GameData.DrawVoyageReport(Disp)
		With Disp
			.BringToFront()
			.Enabled = True
		End With
	End Sub

	''' <summary>閉じるイベント</summary>
	Private Sub OnClose() Handles cPort.Clicked
		' Disabling first stops the screen taking clicks while Dismissed handlers run.
		Me.Disp.Enabled = False
		RaiseEvent Dismissed()
	End Sub

	''' <summary>アイテムリストカーソルイベント</summary>
	Private Sub OnPointerLeft() Handles cList.PointerLeft
		' Shows the checked item's detail again, or a blank area when selectedId is 0.
		Me.DrawItemDetail(Me.selectedId)
	End Sub

	''' <summary>アイテムリスト決定イベント</summary>
	Private Sub OnItemPointed(ByVal index As Integer, ByVal column As Integer) Handles cList.ItemPointed
		Dim item_id As Integer = cList.GetValue(index, "ID")

		Me.DrawItemDetail(item_id)
	End Sub

	''' <summary>アイテムリスト選択変更イベント</summary>
	Private Sub OnSelectionChanged(ByVal index As Integer, ByVal column As Integer) Handles cList.SelectionChanged
		If Me.cList.IsChecked(index) Then
			Me.selectedId = cList.GetValue(index, "ID")
			Dim item As ShipRecord = GameData.Index.GetItem(Me.selectedId)
			Me.cBuy.Active = True
			' Buy is enabled only when the held count is below the maximum and the price does not
			' exceed Money.
			If GameData.Player.GetEntryCount() < GameData.Player.MaxEntryCount() AndAlso item.BasePrice * 2 <= GameData.Text.Money Then
				Me.cBuy.Active = True
			Else
				Me.cBuy.Active = False
			End If
		Else
			Me.cBuy.Active = False
			' A cleared selectedId makes OnPointerLeft draw a blank detail.
			Me.selectedId = 0
		End If
	End Sub

	''' <summary>買うイベント</summary>
	Private Sub OnBuy() Handles cBuy.Clicked
		Dim entryId As Integer
		' Charges the same doubled price shown in column 7 of the list.
		With GameData.Index.GetItem(Me.selectedId)
			entryId = GameData.Player.AddItemEntry(.Id)
			GameData.Text.SubtractMoney(.BasePrice * 2)
		End With
		' Clearing the selection matches the blank detail drawn by DrawItemDetail(0) below.
		Me.selectedId = 0
		Me.cBuy.Active = False
		Me.cBuy.ResetState()

		' Rebuilding recolours prices against the reduced money and redraws the new held count.
		Me.LoadItems()
		Me.DrawItemDetail(0)
		GameData.DrawVoyageReport(Disp)
	End Sub
End Class
