' Lets the user map each column of the table tblDaityou, shown in the grid DG_Zousyo, to one of a
' fixed set of field names such as ISBN, using the combo box cmb_Koumoku, which slides along the
' grid's header row. The mouse handlers store the column under the pointer in the shared field
' Column_No and move the combo over that column, showing the column's current caption. The combo's
' commit handler then writes the chosen name to both the table column caption and the grid column
' style DG_Zousyos(Column_No + 1), and swaps names between the list and the captions. chk_ketugou
' either gives every column its name in fixed order or clears them all and refills the list.
' chk_Midasi takes the first row out of both the table and list_Riyousya as a title row, and can
' put it back.
Imports System.Data.SqlClient

Partial Public Class frm_zTorikomiw
    Inherits System.Windows.Forms.Form

#Region "■初期設定"

    ''' <summary>
    ''' Places and fills the combo when a mouse button is pressed. Unlike MouseMove, a press on a
    ''' data cell also moves the combo, so clicking anywhere in a column selects that column for the
    ''' next choice.
    ''' </summary>
    Private Sub DG_Zousyo_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
               Handles DG_Zousyo.MouseDown
        Dim rect As Rectangle

        ' grid is a form field, and MouseMove reassigns it as well; both handlers do their hit
        ' test through it.
        grid = sender
        Dim H_test As DataGrid.HitTestInfo
        H_test = grid.HitTest(e.X, e.Y)
        ' Column_No is overwritten on every mouse press and every mouse move over a column of the
        ' grid. A choice made in the combo therefore goes to the column last under the pointer.
        If H_test.Column >= 0 Then Column_No = H_test.Column

        ' A list holding only the empty entry has nothing left to assign, for example after
        ' chk_ketugou has been checked, so the combo stays hidden.
        If cmb_Koumoku.Items.Count > 1 Then
            ' Visibility is set before the hit type is checked, so a press on an empty area (None)
            ' or on a row header returns with the combo still shown at its last place.
            cmb_Koumoku.Visible = True
            Select Case H_test.Type
                Case DataGrid.HitTestType.None
                    Exit Sub
                Case DataGrid.HitTestType.Cell
                    ' Only row 0's cell bounds are used, for the column's horizontal place and
                    ' width. The combo keeps its own Top and Height, so it slides sideways only.
                    ' For example, a column at Left 120 and Width 80 puts the combo at left 128
                    ' with width 80.
                    rect = grid.GetCellBounds(0, H_test.Column)
                    cmb_Koumoku.SetBounds(rect.Left + 8, cmb_Koumoku.Top, rect.Width, cmb_Koumoku.Height)
                    ' For these hit types H_test.Column is at least 0, so Column_No equals it
                    ' here. The combo shows the column's current caption, which is empty for an
                    ' unassigned column.
                    cmb_Koumoku.Text = tblDaityou.Columns(Column_No).Caption
                Case DataGrid.HitTestType.ColumnHeader
                    rect = grid.GetCellBounds(0, H_test.Column)
                    cmb_Koumoku.SetBounds(rect.Left + 8, cmb_Koumoku.Top, rect.Width, cmb_Koumoku.Height)
                    cmb_Koumoku.Text = tblDaityou.Columns(Column_No).Caption
                Case DataGrid.HitTestType.ColumnResize
                    rect = grid.GetCellBounds(0, H_test.Column)
                    cmb_Koumoku.SetBounds(rect.Left + 8, cmb_Koumoku.Top, rect.Width, cmb_Koumoku.Height)
                    cmb_Koumoku.Text = tblDaityou.Columns(Column_No).Caption
                ' Row headers, row resize zones, the caption and parent rows do not move the combo
                ' or change its text.
                Case Else
            End Select
        Else
            cmb_Koumoku.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The combo's place comes from column bounds taken at the last mouse event, and scrolling
    ''' makes them stale. It stays hidden until the next press or header hover places it again.
    ''' </summary>
    Private Sub DG_Zousyo_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles DG_Zousyo.Scroll
        cmb_Koumoku.Visible = False
    End Sub

    ''' <summary>
    ''' Tracks the pointer so that the combo follows it along the header row. Data cells move
    ''' nothing here, which lets the pointer go down to the combo without the combo jumping away.
    ''' </summary>
    Private Sub DG_Zousyo_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
        Handles DG_Zousyo.MouseMove

        Dim pnt As Point
        Dim hti As DataGrid.HitTestInfo
        Dim rect As Rectangle
        pnt = DG_Zousyo.PointToClient(Cursor.Position)
        hti = DG_Zousyo.HitTest(pnt)
        System.Console.WriteLine(hti.ToString())

        grid = sender
        Dim H_test As DataGrid.HitTestInfo
        H_test = grid.HitTest(e.X, e.Y)
        ' Column_No follows the pointer over any column, even where the combo is not moved.
        ' Areas that are no column leave it as it is.
        If H_test.Column >= 0 Then Column_No = H_test.Column

        ' This is the same rule as in MouseDown: with only the empty entry left, the combo is kept
        ' hidden.
        If cmb_Koumoku.Items.Count > 1 Then
            Select Case H_test.Type
                ' Leaving the grid's active areas hides the combo on a move. A press there leaves
                ' it shown.
                Case DataGrid.HitTestType.None
                    cmb_Koumoku.Visible = False
                ' The empty Cell case keeps the combo where the header hover left it, while
                ' Column_No is still updated above.
                Case DataGrid.HitTestType.Cell
                Case DataGrid.HitTestType.ColumnHeader
                    cmb_Koumoku.Visible = True
                    ' The same placement as in MouseDown: row 0's bounds give left + 8 and the
                    ' column width, while top and height stay fixed.
                    rect = grid.GetCellBounds(0, H_test.Column)
                    cmb_Koumoku.SetBounds(rect.Left + 8, cmb_Koumoku.Top, rect.Width, cmb_Koumoku.Height)
                    If tblDaityou.Columns(H_test.Column).Caption = "" Then
                        cmb_Koumoku.Text = ""
                    Else
                        cmb_Koumoku.Text = tblDaityou.Columns(H_test.Column).Caption
                    End If
                ' These empty cases leave the combo's place, visibility and text unchanged.
                Case DataGrid.HitTestType.RowHeader
                Case DataGrid.HitTestType.ColumnResize
                    cmb_Koumoku.Visible = True
                    rect = grid.GetCellBounds(0, H_test.Column)
                    cmb_Koumoku.SetBounds(rect.Left + 8, cmb_Koumoku.Top, rect.Width, cmb_Koumoku.Height)
                    If tblDaityou.Columns(H_test.Column).Caption = "" Then
                        cmb_Koumoku.Text = ""
                    Else
                        cmb_Koumoku.Text = tblDaityou.Columns(H_test.Column).Caption
                    End If
                Case DataGrid.HitTestType.RowResize
                Case DataGrid.HitTestType.Caption
                Case DataGrid.HitTestType.ParentRows
                Case Else
            End Select
        Else
            cmb_Koumoku.Visible = False
        End If
    End Sub

    'タイトル行の固定化
    Private Sub chk_Midasi_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
              Handles chk_Midasi.CheckedChanged
        ' Checking removes list item 0 and table row 0 together, so the list and the table stay
        ' row-aligned. Midasi keeps the raw list text so that unchecking can rebuild the row.
        If chk_Midasi.Checked = True Then
            Midasi = list_Riyousya.Items(0)
            list_Riyousya.Items.RemoveAt(0)
            ' Rows.RemoveAt drops the row outright. AcceptChanges then commits every pending
            ' change in the table, so no row is left marked as added or modified.
            tblDaityou.Rows.RemoveAt(0)
            tblDaityou.AcceptChanges()
        ElseIf chk_Midasi.Checked = False Then
            ' Nothing has been saved yet, so there is nothing to restore. The exit also ensures
            ' that Len(Midasi) - 1 below is never negative.
            If Midasi = "" Then Exit Sub
            newRow1 = tblDaityou.NewRow()
            ' The list gets the untrimmed text back. A later check therefore stores the same form
            ' in Midasi again, even though Midasi itself is trimmed on the next line.
            list_Riyousya.Items.Insert(0, Midasi)
            ' The last character is cut before splitting. For example, "ISBN,登録番号," becomes
            ' "ISBN,登録番号", and Split gives two values for the row's first two fields.
            Midasi = Microsoft.VisualBasic.Left(Midasi, Len(Midasi) - 1)
            newRow1.ItemArray = Split(Midasi, ",")
            ' The rebuilt row goes back to position 0, in step with the list item inserted above.
            tblDaityou.Rows.InsertAt(newRow1, 0)
            tblDaityou.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Checking assigns the 43 fixed names to the table columns in order. Unchecking blanks every
    ''' caption and returns all names to the combo list. Both paths end with the combo hidden, and
    ''' the next mouse event places it again.
    ''' </summary>
    Private Sub chk_ketugou_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chk_ketugou.Click
        Dim i As Integer
        If chk_ketugou.Checked = True Then
            ' The loop stops at Columns.Count - 2, so the last table column is never touched. With
            ' 10 columns, i runs from 0 to 8, naming columns 0–8 from ISBN to 叢書名等カナ. An index
            ' above 42 matches no case and is skipped.
            For i = 0 To tblDaityou.Columns.Count - 2
                Select Case i
                    Case 0 'A:ISBN
                        ' Grid column styles are offset by one: DG_Zousyos(i + 1) is the header
                        ' for tblDaityou.Columns(i). The commit handler uses the same offset.
                        DG_Zousyos(1).HeaderText = "ISBN"
                        tblDaityou.Columns(0).Caption = "ISBN"
                    Case 1 'B:登録番号
                        DG_Zousyos(2).HeaderText = "登録番号"
                        tblDaityou.Columns(1).Caption = "登録番号"
                    Case 2 'C:受入日
                        DG_Zousyos(3).HeaderText = "受入日"
                        tblDaityou.Columns(2).Caption = "受入日"
                    Case 3 'D:資料名
                        DG_Zousyos(4).HeaderText = "資料名"
                        tblDaityou.Columns(3).Caption = "資料名"
                    Case 4 'E:資料名カナ
                        DG_Zousyos(5).HeaderText = "資料名カナ"
                        tblDaityou.Columns(4).Caption = "資料名カナ"
                    Case 5 'F:副書名
                        DG_Zousyos(6).HeaderText = "副書名"
                        tblDaityou.Columns(5).Caption = "副書名"
                    Case 6 'G:副書名カナ
                        DG_Zousyos(7).HeaderText = "副書名カナ"
                        tblDaityou.Columns(6).Caption = "副書名カナ"
                    Case 7 'H:叢書名等
                        DG_Zousyos(8).HeaderText = "叢書名等"
                        tblDaityou.Columns(7).Caption = "叢書名等"
                    Case 8 'I:叢書名等カナ
                        DG_Zousyos(9).HeaderText = "叢書名等カナ"
                        tblDaityou.Columns(8).Caption = "叢書名等カナ"
                    Case 9 'J:著者名
                        DG_Zousyos(10).HeaderText = "著者名"
                        tblDaityou.Columns(9).Caption = "著者名"
                    Case 10 'K:著者名カナ
                        DG_Zousyos(11).HeaderText = "著者名カナ"
                        tblDaityou.Columns(10).Caption = "著者名カナ"
                    Case 11 'L:媒体種別
                        DG_Zousyos(12).HeaderText = "媒体種別"
                        tblDaityou.Columns(11).Caption = "媒体種別"
                    Case 12 'M:分類記号
                        DG_Zousyos(13).HeaderText = "分類記号"
                        tblDaityou.Columns(12).Caption = "分類記号"
                    Case 13 'N:図書記号
                        DG_Zousyos(14).HeaderText = "図書記号"
                        tblDaityou.Columns(13).Caption = "図書記号"
                    Case 14 'O:巻冊記号
                        DG_Zousyos(15).HeaderText = "巻冊記号"
                        tblDaityou.Columns(14).Caption = "巻冊記号"
                    Case 15 'P:出版社
                        DG_Zousyos(16).HeaderText = "出版社"
                        tblDaityou.Columns(15).Caption = "出版社"
                    Case 16 'Q:出版年
                        DG_Zousyos(17).HeaderText = "出版年"
                        tblDaityou.Columns(16).Caption = "出版年"
                    Case 17 'R:頁数
                        DG_Zousyos(18).HeaderText = "頁数"
                        tblDaityou.Columns(17).Caption = "頁数"
                    Case 18 'S:大きさ
                        DG_Zousyos(19).HeaderText = "大きさ"
                        tblDaityou.Columns(18).Caption = "大きさ"
                    Case 19 'T:本体価格
                        DG_Zousyos(20).HeaderText = "本体価格"
                        tblDaityou.Columns(19).Caption = "本体価格"
                    Case 20 'U:TRCMARCNO
                        DG_Zousyos(21).HeaderText = "TRCMARCNO"
                        tblDaityou.Columns(20).Caption = "TRCMARCNO"
                    Case 21 'V:内容紹介
                        DG_Zousyos(22).HeaderText = "内容紹介"
                        tblDaityou.Columns(21).Caption = "内容紹介"
                    Case 22 'W:件名
                        DG_Zousyos(23).HeaderText = "件名"
                        tblDaityou.Columns(22).Caption = "件名"
                    Case 23 'X:財源
                        DG_Zousyos(24).HeaderText = "財源"
                        tblDaityou.Columns(23).Caption = "財源"
                    Case 24 'Y:受入先
                        DG_Zousyos(25).HeaderText = "受入先"
                        tblDaityou.Columns(24).Caption = "受入先"
                    Case 25 'Z:受入価格
                        DG_Zousyos(26).HeaderText = "受入価格"
                        tblDaityou.Columns(25).Caption = "受入価格"
                    Case 26 'AA:保管場所
                        DG_Zousyos(27).HeaderText = "保管場所"
                        tblDaityou.Columns(26).Caption = "保管場所"
                    Case 27 'AB:別置記号
                        DG_Zousyos(28).HeaderText = "別置記号"
                        tblDaityou.Columns(27).Caption = "別置記号"
                    Case 28 'AC:備考
                        DG_Zousyos(29).HeaderText = "備考"
                        tblDaityou.Columns(28).Caption = "備考"
                    Case 29 'AD:付記事項
                        DG_Zousyos(30).HeaderText = "付記事項"
                        tblDaityou.Columns(29).Caption = "付記事項"
                    Case 30 'AE:注記
                        DG_Zousyos(31).HeaderText = "注記"
                        tblDaityou.Columns(30).Caption = "注記"
                    Case 31 'AF:除籍本
                        DG_Zousyos(32).HeaderText = "除籍本"
                        tblDaityou.Columns(31).Caption = "除籍本"
                    Case 32 'AG:除籍日
                        DG_Zousyos(33).HeaderText = "除籍日"
                        tblDaityou.Columns(32).Caption = "除籍日"
                    Case 33 'AH:除籍番号
                        DG_Zousyos(34).HeaderText = "除籍番号"
                        tblDaityou.Columns(33).Caption = "除籍番号"
                    Case 34 'AI:除籍理由
                        DG_Zousyos(35).HeaderText = "除籍理由"
                        tblDaityou.Columns(34).Caption = "除籍理由"
                    Case 35 'AJ:不明本
                        DG_Zousyos(36).HeaderText = "不明本"
                        tblDaityou.Columns(35).Caption = "不明本"
                    Case 36 'AK:不明日
                        DG_Zousyos(37).HeaderText = "不明日"
                        tblDaityou.Columns(36).Caption = "不明日"
                    Case 37 'AL:不明理由
                        DG_Zousyos(38).HeaderText = "不明理由"
                        tblDaityou.Columns(37).Caption = "不明理由"
                    Case 38 'AM:未点検回数
                        DG_Zousyos(39).HeaderText = "未点検回数"
                        tblDaityou.Columns(38).Caption = "未点検回数"
                    Case 39 'AN:持ち出し禁止
                        DG_Zousyos(40).HeaderText = "持ち出し禁止"
                        tblDaityou.Columns(39).Caption = "持ち出し禁止"
                    Case 40 'AO:バーコード印刷済
                        DG_Zousyos(41).HeaderText = "バーコード印刷済"
                        tblDaityou.Columns(40).Caption = "バーコード印刷済"
                    Case 41 'AP:背ラベル印刷済
                        DG_Zousyos(42).HeaderText = "背ラベル印刷済"
                        tblDaityou.Columns(41).Caption = "背ラベル印刷済"
                    Case 42 'AQ任意項目
                        DG_Zousyos(43).HeaderText = "任意項目"
                        tblDaityou.Columns(42).Caption = "任意項目"
                End Select
            Next
            ' Every name is now in use, so the list keeps only the empty entry. Its count of 1
            ' makes both mouse handlers keep the combo hidden.
            cmb_Koumoku.Items.Clear()
            cmb_Koumoku.Items.Add("")
            ' Refresh redraws the grid so that the new header texts appear at once.
            Me.DG_Zousyo.Refresh()
        Else
            ' This uses the same bounds and offset as the assigning branch. Here every covered
            ' header and caption is set to empty.
            For i = 0 To tblDaityou.Columns.Count - 2
                Select Case i
                    Case 0 'A:ISBN
                        DG_Zousyos(1).HeaderText = ""
                        tblDaityou.Columns(0).Caption = ""
                    Case 1 'B:登録番号
                        DG_Zousyos(2).HeaderText = ""
                        tblDaityou.Columns(1).Caption = ""
                    Case 2 'C:受入日
                        DG_Zousyos(3).HeaderText = ""
                        tblDaityou.Columns(2).Caption = ""
                    Case 3 'D:資料名
                        DG_Zousyos(4).HeaderText = ""
                        tblDaityou.Columns(3).Caption = ""
                    Case 4 'E:資料名カナ
                        DG_Zousyos(5).HeaderText = ""
                        tblDaityou.Columns(4).Caption = ""
                    Case 5 'F:副書名
                        DG_Zousyos(6).HeaderText = ""
                        tblDaityou.Columns(5).Caption = ""
                    Case 6 'G:副書名カナ
                        DG_Zousyos(7).HeaderText = ""
                        tblDaityou.Columns(6).Caption = ""
                    Case 7 'H:叢書名等
                        DG_Zousyos(8).HeaderText = ""
                        tblDaityou.Columns(7).Caption = ""
                    Case 8 'I:叢書名等カナ
                        DG_Zousyos(9).HeaderText = ""
                        tblDaityou.Columns(8).Caption = ""
                    Case 9 'J:著者名
                        DG_Zousyos(10).HeaderText = ""
                        tblDaityou.Columns(9).Caption = ""
                    Case 10 'K:著者名カナ
                        DG_Zousyos(11).HeaderText = ""
                        tblDaityou.Columns(10).Caption = ""
                    Case 11 'L:媒体種別
                        DG_Zousyos(12).HeaderText = ""
                        tblDaityou.Columns(11).Caption = ""
                    Case 12 'M:分類記号
                        DG_Zousyos(13).HeaderText = ""
                        tblDaityou.Columns(12).Caption = ""
                    Case 13 'N:図書記号
                        DG_Zousyos(14).HeaderText = ""
                        tblDaityou.Columns(13).Caption = ""
                    Case 14 'O:巻冊記号
                        DG_Zousyos(15).HeaderText = ""
                        tblDaityou.Columns(14).Caption = ""
                    Case 15 'P:出版社
                        DG_Zousyos(16).HeaderText = ""
                        tblDaityou.Columns(15).Caption = ""
                    Case 16 'Q:出版年
                        DG_Zousyos(17).HeaderText = ""
                        tblDaityou.Columns(16).Caption = ""
                    Case 17 'R:頁数
                        DG_Zousyos(18).HeaderText = ""
                        tblDaityou.Columns(17).Caption = ""
                    Case 18 'S:大きさ
                        DG_Zousyos(19).HeaderText = ""
                        tblDaityou.Columns(18).Caption = ""
                    Case 19 'T:本体価格
                        DG_Zousyos(20).HeaderText = ""
                        tblDaityou.Columns(19).Caption = ""
                    Case 20 'U:TRCMARCNO
                        DG_Zousyos(21).HeaderText = ""
                        tblDaityou.Columns(20).Caption = ""
                    Case 21 'V:内容紹介
                        DG_Zousyos(22).HeaderText = ""
                        tblDaityou.Columns(21).Caption = ""
                    Case 22 'W:件名
                        DG_Zousyos(23).HeaderText = ""
                        tblDaityou.Columns(22).Caption = ""
                    Case 23 'X:財源
                        DG_Zousyos(24).HeaderText = ""
                        tblDaityou.Columns(23).Caption = ""
                    Case 24 'Y:受入先
                        DG_Zousyos(25).HeaderText = ""
                        tblDaityou.Columns(24).Caption = ""
                    Case 25 'Z:受入価格
                        DG_Zousyos(26).HeaderText = ""
                        tblDaityou.Columns(25).Caption = ""
                    Case 26 'AA:保管場所
                        DG_Zousyos(27).HeaderText = ""
                        tblDaityou.Columns(26).Caption = ""
                    Case 27 'AB:別置記号
                        DG_Zousyos(28).HeaderText = ""
                        tblDaityou.Columns(27).Caption = ""
                    Case 28 'AC:備考
                        DG_Zousyos(29).HeaderText = ""
                        tblDaityou.Columns(28).Caption = ""
                    Case 29 'AD:付記事項
                        DG_Zousyos(30).HeaderText = ""
                        tblDaityou.Columns(29).Caption = ""
                    Case 30 'AE:注記
                        DG_Zousyos(31).HeaderText = ""
                        tblDaityou.Columns(30).Caption = ""
                    Case 31 'AF:除籍本
                        DG_Zousyos(32).HeaderText = ""
                        tblDaityou.Columns(31).Caption = ""
                    Case 32 'AG:除籍日
                        DG_Zousyos(33).HeaderText = ""
                        tblDaityou.Columns(32).Caption = ""
                    Case 33 'AH:除籍番号
                        DG_Zousyos(34).HeaderText = ""
                        tblDaityou.Columns(33).Caption = ""
                    Case 34 'AI:除籍理由
                        DG_Zousyos(35).HeaderText = ""
                        tblDaityou.Columns(34).Caption = ""
                    Case 35 'AJ:不明本
                        DG_Zousyos(36).HeaderText = ""
                        tblDaityou.Columns(35).Caption = ""
                    Case 36 'AK:不明日
                        DG_Zousyos(37).HeaderText = ""
                        tblDaityou.Columns(36).Caption = ""
                    Case 37 'AL:不明理由
                        DG_Zousyos(38).HeaderText = ""
                        tblDaityou.Columns(37).Caption = ""
                    Case 38 'AM:未点検回数
                        DG_Zousyos(39).HeaderText = ""
                        tblDaityou.Columns(38).Caption = ""
                    Case 39 'AN:持ち出し禁止
                        DG_Zousyos(40).HeaderText = ""
                        tblDaityou.Columns(39).Caption = ""
                    Case 40 'AO:バーコード印刷済
                        DG_Zousyos(41).HeaderText = ""
                        tblDaityou.Columns(40).Caption = ""
                    Case 41 'AP:背ラベル印刷済
                        DG_Zousyos(42).HeaderText = ""
                        tblDaityou.Columns(41).Caption = ""
                    Case 42 'AQ任意項目
                        DG_Zousyos(43).HeaderText = ""
                        tblDaityou.Columns(42).Caption = ""
                End Select
            Next

            ' Because all covered captions were just emptied, every name is free again. The list
            ' is rebuilt as the empty entry followed by the 43 names, in the same order as the
            ' Select cases.
            cmb_Koumoku.Items.Clear()
            cmb_Koumoku.Items.Add("")
            cmb_Koumoku.Items.Add("ISBN")
            cmb_Koumoku.Items.Add("登録番号")
            cmb_Koumoku.Items.Add("受入日")
            cmb_Koumoku.Items.Add("資料名")
            cmb_Koumoku.Items.Add("資料名カナ")
            cmb_Koumoku.Items.Add("副書名")
            cmb_Koumoku.Items.Add("副書名カナ")
            cmb_Koumoku.Items.Add("叢書名等")
            cmb_Koumoku.Items.Add("叢書名等カナ")
            cmb_Koumoku.Items.Add("著者名")
            cmb_Koumoku.Items.Add("著者名カナ")
            cmb_Koumoku.Items.Add("媒体種別")
            cmb_Koumoku.Items.Add("分類記号")
            cmb_Koumoku.Items.Add("図書記号")
            cmb_Koumoku.Items.Add("巻冊記号")
            cmb_Koumoku.Items.Add("出版社")
            cmb_Koumoku.Items.Add("出版年")
            cmb_Koumoku.Items.Add("頁数")
            cmb_Koumoku.Items.Add("大きさ")
            cmb_Koumoku.Items.Add("本体価格")
            cmb_Koumoku.Items.Add("TRCMARCNO")
            cmb_Koumoku.Items.Add("内容紹介")
            cmb_Koumoku.Items.Add("件名")
            cmb_Koumoku.Items.Add("財源")
            cmb_Koumoku.Items.Add("受入先")
            cmb_Koumoku.Items.Add("受入価格")
            cmb_Koumoku.Items.Add("保管場所")
            cmb_Koumoku.Items.Add("別置記号")
            cmb_Koumoku.Items.Add("備考")
            cmb_Koumoku.Items.Add("付記事項")
            cmb_Koumoku.Items.Add("注記")
            cmb_Koumoku.Items.Add("除籍本")
            cmb_Koumoku.Items.Add("除籍日")
            cmb_Koumoku.Items.Add("除籍番号")
            cmb_Koumoku.Items.Add("除籍理由")
            cmb_Koumoku.Items.Add("不明本")
            cmb_Koumoku.Items.Add("不明日")
            cmb_Koumoku.Items.Add("不明理由")
            cmb_Koumoku.Items.Add("未点検回数")
            cmb_Koumoku.Items.Add("持ち出し禁止")
            cmb_Koumoku.Items.Add("バーコード印刷済")
            cmb_Koumoku.Items.Add("背ラベル印刷済")
            cmb_Koumoku.Items.Add("任意項目")
            Me.DG_Zousyo.Refresh()
        End If
        ' The combo is hidden on both paths, so it never shows a list that no longer matches its
        ' last placement.
        cmb_Koumoku.Visible = False
    End Sub

    ''' <summary>
    ''' Applies the committed choice to the column in Column_No. That is the column last under the
    ''' pointer, not necessarily the one the combo is drawn over. The column's previous name is
    ''' appended back to the list, and the newly chosen name is taken out of it. As a result, the
    ''' list holds the names that no column is using.
    ''' </summary>
    Private Sub cmb_Koumoku_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles cmb_Koumoku.SelectionChangeCommitted
        ' Example: column 3 has caption 資料名 and the user picks ISBN. 資料名 is appended to the list,
        ' DG_Zousyos(4) and column 3 get ISBN, and ISBN leaves the list.
        If tblDaityou.Columns.Item(Column_No).Caption <> "" Then
            If cmb_Koumoku.Text = "" Then
                ' Choosing the empty entry clears the column. The old name returns to the list,
                ' while the empty entry stays so other columns can still be cleared.
                cmb_Koumoku.Items.Add(tblDaityou.Columns.Item(Column_No).Caption)
                DG_Zousyos(Column_No + 1).HeaderText = cmb_Koumoku.Text
                tblDaityou.Columns.Item(Column_No).Caption = cmb_Koumoku.Text
            Else
                ' Returned names go to the end of the list, so the list order drifts from the
                ' fixed order after a few swaps.
                cmb_Koumoku.Items.Add(tblDaityou.Columns.Item(Column_No).Caption)
                DG_Zousyos(Column_No + 1).HeaderText = cmb_Koumoku.Text
                tblDaityou.Columns.Item(Column_No).Caption = cmb_Koumoku.Text
                ' Items.Remove removes the first entry equal to the chosen text. The old caption
                ' was added just before, but it differs from the choice, so it stays in the list.
                cmb_Koumoku.Items.Remove(cmb_Koumoku.Text)
            End If
        Else
            ' The column had no field yet, so nothing is returned to the list; only a chosen name
            ' is taken out of it, never the empty entry.
            DG_Zousyos(Column_No + 1).HeaderText = cmb_Koumoku.Text
            tblDaityou.Columns.Item(Column_No).Caption = cmb_Koumoku.Text
            If cmb_Koumoku.Text <> "" Then cmb_Koumoku.Items.Remove(cmb_Koumoku.Text)
        End If
    End Sub
#End Region


End Class
