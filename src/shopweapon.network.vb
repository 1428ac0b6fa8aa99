Partial Public Class ShopView

	''' <summary>モニタ下部（所持数）描画</summary>
	Private Sub DrawStatus()
		Dim status_font As New Drawing.Font("MS UI Gothic", 14)

		Using outbuf As Drawing.Graphics = Drawing.Graphics.FromImage(Me.Disp.Image)

			' The background strip is redrawn first so the previous status text is covered before
			' new text is drawn.
			outbuf.DrawImage(GameData.Images.rj("武器屋"), 340, 530, New Drawing.Rectangle(20, 530, 400, 40), Drawing.GraphicsUnit.Pixel)
			' Equality means the limit is reached, so the yellow limit message is shown instead of
			' the count.
			If GameData.Player.ciz() = GameData.Player.ciw() Then
				Calc.DrawText(outbuf, "所持アイテムが限界です(" & GameData.Player.ciw() & "個)", status_font, New Drawing.RectangleF(340, 530, 400, 40), Drawing.Color.Yellow, Drawing.StringAlignment.Near, Drawing.StringAlignment.Near, False)
			Else
				Calc.DrawText(outbuf, "所持アイテム" & GameData.Player.ciz() & "個(最大" & GameData.Player.ciw() & "個)", status_font, New Drawing.RectangleF(340, 530, 400, 40), Drawing.Color.Black, Drawing.StringAlignment.Near, Drawing.StringAlignment.Near, False)
			End If
		End Using
		status_font.Dispose()

		Disp.Refresh()
	End Sub

	''' <summary>アイテムリスト展開</summary>
	Private Sub LoadItems()
		Dim ship_list As Collection = GameData.Index.ccg()
		Dim data As Row
		Dim tmp_list As New ArrayList

		For Each item As ShipRecord In ship_list
			With item
				' Only records with Durability 1 and Speed of 14 or less are listed.
				If .Durability = 1 AndAlso .Speed <= 14 Then
					data = New Row(8)
					data.wb(0, 0)
					data.wb(1, .Name)
					data.wb(2, GameData.Player.cjg(.Speed))
					data.wb(3, .Hull)
					data.wb(4, .Sails)
					data.wb(5, .Cannons)
					data.wb(6, .Crew)
					data.wb(7, .Cargo * 2)										'購入価格
					' Column 7 is coloured red when GameData.Text.gkx is below the price. The row
					' still stays in the list.
					If GameData.Text.gkx < .Cargo * 2 Then data.wd(7, "ff0000")			'買えないカラー
					data.wb(8, .Id)
					tmp_list.Add(data)
				End If
			End With
		Next
		' adv is called only when at least one record qualifies.
		If tmp_list.Count > 0 Then
			cList.adv(GameData.Table.yk("武器屋"), tmp_list)
		End If
		Me.DrawStatus()
	End Sub

	''' <summary>アイテム詳細描画</summary>
	Private Sub DrawItemDetail(ByVal ary_id As Integer)
		Using outbuf As Drawing.Graphics = Drawing.Graphics.FromImage(Disp.Image)
			outbuf.DrawImage(GameData.Images.rj("武器屋"), 320 + detailArea.Left, 0 + Me.detailArea.Top, New Drawing.Rectangle(Me.detailArea.Left, Me.detailArea.Top, Me.detailArea.Width, Me.detailArea.Height), Drawing.GraphicsUnit.Pixel)

			If ary_id > 0 Then
				With GameData.Index.cdc(ary_id)
					'<font style------------------------------------------------------------------------------------------------------------->
					Dim list_text_font As New Drawing.Font("MS UI Gothic", 14)

					'<描画------------------------------------------------------------------------------------------------------------------>
					Calc.DrawText(outbuf, GameData.Player.cjh(.Speed), list_text_font, New Drawing.RectangleF(320 + Me.detailArea.Left, 0 + Me.detailArea.Top, detailArea.Width, detailArea.Height), Drawing.Color.White, Drawing.StringAlignment.Near, Drawing.StringAlignment.Near, False)
					'<dispose--------------------------------------------------------------------------------------------------------------->
					list_text_font.Dispose()
				End With
			End If
		End Using

		Disp.Refresh()
	End Sub

	''' <summary>メニュー表示</summary>
	Public Sub Show()
		LoadItems()
		GameData.DrawVoyageReport(Disp)
		With Disp
			.BringToFront()
			.Enabled = True
		End With
	End Sub

	''' <summary>閉じるイベント</summary>
	Private Sub OnClose() Handles cPort.Clicked
		' Disp is disabled before Dismissed is raised, so it takes no input while closing.
		Me.Disp.Enabled = False
		RaiseEvent Dismissed()
	End Sub

	''' <summary>アイテムリストカーソルイベント</summary>
	Private Sub OnItemSelected() Handles cList.PointerLeft
		Me.DrawItemDetail(Me.selectedId)
	End Sub

	''' <summary>アイテムリスト決定イベント</summary>
	Private Sub OnItemActivated(ByVal obj_id As Integer, ByVal cursor_pos As Integer) Handles cList.ItemPointed
		Dim item_id As Integer = cList.aeh(obj_id, "ID")

		Me.DrawItemDetail(item_id)
	End Sub

	''' <summary>アイテムリスト選択変更イベント</summary>
	Private Sub OnGridChanged(ByVal obj_id As Integer, ByVal cursor_pos As Integer) Handles cList.SelectionChanged
		If Me.cList.aei(obj_id) Then
			Me.selectedId = cList.aeh(obj_id, "ID")
			Dim temp__ As ShipRecord = GameData.Index.cdc(Me.selectedId)
			Me.cBuy.fxs = True
			' Buy is enabled only when the held count is below the maximum and the price does not
			' exceed gkx.
			If GameData.Player.ciz() < GameData.Player.ciw() AndAlso temp__.Cargo * 2 <= GameData.Text.gkx Then
				Me.cBuy.fxs = True
			Else
				Me.cBuy.fxs = False
			End If
		Else
			Me.cBuy.fxs = False
			Me.selectedId = 0
		End If
	End Sub

	''' <summary>買うイベント</summary>
	Private Sub OnBuy() Handles cBuy.Clicked
		Dim pp As Integer
		With GameData.Index.cdc(Me.selectedId)
			pp = GameData.Player.cja(.Id)
			GameData.Text.dnq(.Cargo * 2)
		End With
		' The selection is cleared and Buy disabled because the list is reloaded; the next grid
		' change re-enables it.
		Me.selectedId = 0
		Me.cBuy.fxs = False
		Me.cBuy.aog()

		Me.LoadItems()
		Me.DrawItemDetail(0)
		GameData.DrawVoyageReport(Disp)
	End Sub
End Class
