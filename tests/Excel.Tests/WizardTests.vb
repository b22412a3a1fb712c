''' <summary>The wizard's jobs, run through its own handlers as a user runs them.</summary>
<Collection("wizard")>
Public Class WizardTests
    ''' <summary>
    ''' The message the tests expect when the catalog can't be reached.
    ''' </summary>
    Private Const CannotConnect As String = "スクールプロデータベースに接続出来ません"
    ''' <summary>
    ''' Three-record input file in the test output folder.
    ''' </summary>
    Private ReadOnly Three As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data/three.dat")

    Public Sub New()
        ' xUnit builds a new instance per test, so each test starts from empty book tables.
        Db.Reset()
    End Sub

    ''' <summary>
    ''' A parameterless non-public method is invoked if one has the name; otherwise a non-public
    ''' field of that name is read.
    ''' </summary>
    Private Shared Function PrivateMember(ByVal f As frm_zTorikomiw, ByVal name As String) As Object
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim m = GetType(frm_zTorikomiw).GetMethod(name, flags)
        If m IsNot Nothing Then Return m.Invoke(f, Nothing)
        Return GetType(frm_zTorikomiw).GetField(name, flags).GetValue(f)
    End Function

    ''' <summary>The program writes its logs to the desktop.</summary>
    Private Shared Function OnDesktop(ByVal name As String) As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), name)
    End Function

    ''' <summary>Starts the wizard as the program does and reads the file; page 1 is shown.</summary>
    Private Shared Function Started(ByVal u As User, ByVal file As String) As frm_zTorikomiw
        ' Queued before Show, since showing the wizard opens the file dialog and reads the file
        ' before Show returns.
        u.Answers(User.Pick(file))
        Dim f As New frm_zTorikomiw
        f.Show()
        Return f
    End Function

    ''' <summary>The user ticks the fixed layout on page 2 and goes on to the check on page 3.</summary>
    Private Shared Sub Checked(ByVal f As frm_zTorikomiw)
        ' Raise rather than setting Checked, so the form's own click handler maps the columns.
        f.btn_Next.PerformClick()
        User.Raise(f.chk_ketugou, "OnClick", EventArgs.Empty)
        f.btn_Next.PerformClick()
    End Sub

    <Fact>
    Public Sub Start_without_the_database_says_so_and_offers_参照()
        Using Db.Moved(Path.Combine(Server.DataDir, "away.mdf"))
            User.Run(Sub(u)
                         Dim f As New frm_zTorikomiw
                         f.Show()
                         ' One message only; the wizard stays open with 参照 enabled and reads
                         ' nothing.
                         Assert.Equal({CannotConnect}, u.Messages)
                         Assert.True(f.but_Path.Enabled)
                         Assert.Equal(0, f.tblDaityou.Rows.Count)
                     End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Reading_a_file_gives_one_row_a_record_numbered_on_from_the_largest()
        ' The largest existing 登録番号 is 41, so the three rows get 42, 43 and 44 in column 1.
        Db.Exec("INSERT INTO Ｔ＿図書 (ID, 登録番号) VALUES (7, 41)")
        User.Run(Sub(u)
                     Dim f = Started(u, Three)
                     Assert.False(f.but_Path.Enabled)
                     Assert.Equal(3, f.tblDaityou.Rows.Count)
                     Dim r = f.tblDaityou.Rows(0)
                     Assert.Equal({"42", "43", "44"}, f.tblDaityou.Rows.Cast(Of DataRow).Select(Function(x) CStr(x(1))))
                     ' Columns sit in the positions the fixed layout later names: 0 ISBN, 1 登録番号,
                     ' 2 受入日, 3 資料名.
                     Assert.Equal("4123456789", r(0))
                     Assert.Equal("吾輩は猫である副題第1巻", r(3))
                     Assert.Equal("夏目漱石 著", r(9))
                     Assert.Equal("913.6", r(12))
                     Assert.Equal("1", r(14))
                     Assert.Equal("岩波書店", r(15))
                     Assert.Equal("2015", r(16))
                     Assert.Equal("1800", r(19))
                     ' The leading space is part of the expected value.
                     Assert.Equal(" 作品一 作品 二", r(21))
                     Assert.Equal("注記です", r(30))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Cancel_in_the_file_dialog_closes_the_wizard()
        User.Run(Sub(u)
                     ' Cancelling the start-up file dialog disposes the wizard during Show;
                     ' cancelling the dialog that 取込 opens does the same.
                     u.Answers(User.Cancel)
                     Dim f As New frm_zTorikomiw
                     f.Show()
                     Assert.True(f.IsDisposed)
                     f = Started(u, Three)
                     u.Answers(User.Cancel)
                     f.btn_Torikomi.PerformClick()
                     Assert.True(f.IsDisposed)
                 End Sub)
    End Sub

    <Fact>
    Public Sub The_wait_dialogs_abort_stops_the_reading()
        Dim big As String = Path.Combine(Server.DataDir, "big.dat")
        ' Three's lines repeated 1000 times give 3000 records, written into DataDir so the fixture
        ' deletes the file.
        File.WriteAllLines(big, Enumerable.Repeat(File.ReadAllLines(Three), 1000).SelectMany(Function(x) x))
        User.Run(Sub(u)
                     ' Abort waits for the wait dialog of the long read; nothing left unanswered
                     ' shows it was pressed, and fewer than 3000 rows shows the read stopped
                     ' early.
                     u.Answers(User.Pick(big), User.Abort)
                     Dim f As New frm_zTorikomiw
                     f.Show()
                     Assert.Equal(0, u.Unanswered)
                     Assert.InRange(f.tblDaityou.Rows.Count, 0, 2999)
                 End Sub)
    End Sub

    <Fact>
    Public Sub 次へ_戻る_and_終了_move_between_the_pages()
        User.Run(Sub(u)
                     Dim f = Started(u, Three)
                     Assert.True(f.Panel1.Visible)
                     ' Back is off on page 1; on page 3 Next reads 実行 and going back restores 次へ;
                     ' btn_Cancel closes the wizard.
                     Assert.False(f.btn_Back.Enabled)
                     f.btn_Next.PerformClick()
                     Assert.True(f.Panel2.Visible)
                     Assert.NotEqual(0, f.cmb_Koumoku.Width)
                     f.btn_Back.PerformClick()
                     Assert.True(f.Panel1.Visible)
                     Checked(f)
                     Assert.True(f.Panel3.Visible)
                     Assert.Equal("実行", f.btn_Next.Text)
                     f.btn_Back.PerformClick()
                     Assert.True(f.Panel2.Visible)
                     Assert.Equal("次へ", f.btn_Next.Text)
                     f.btn_Cancel.PerformClick()
                     Assert.True(f.IsDisposed)
                 End Sub)
    End Sub

    <Fact>
    Public Sub Columns_are_mapped_by_the_fixed_layout_or_one_field_at_a_time()
        User.Run(Sub(u)
                     Dim f = Started(u, Three)
                     ' Re-read on each call, so it shows the current mapping. The fixed layout
                     ' names 43 columns, the last 任意項目, and unticking clears them all.
                     Dim captions = Function() f.tblDaityou.Columns.Cast(Of DataColumn).Take(43).Select(Function(c) c.Caption).ToArray()
                     f.btn_Next.PerformClick()
                     User.Raise(f.chk_ketugou, "OnClick", EventArgs.Empty)
                     Assert.True(f.chk_ketugou.Checked)
                     Assert.Equal({"ISBN", "登録番号", "受入日", "資料名"}, captions().Take(4))
                     Assert.Equal("任意項目", captions()(42))
                     User.Raise(f.chk_ketugou, "OnClick", EventArgs.Empty)
                     Assert.All(captions(), Sub(c) Assert.Equal("", c))

                     ' Five pixels above row 0's cell in column 3 is that column's header, so the
                     ' press puts the combo on column 3.
                     Dim header = f.DG_Zousyo.GetCellBounds(0, 3)
                     User.Raise(f.DG_Zousyo, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, header.Left + 5, header.Top - 5, 0))
                     ' Choosing a field names the column and takes it out of the list, so one
                     ' field maps to one column; choosing "" frees it again.
                     f.cmb_Koumoku.SelectedItem = "登録番号"
                     User.Raise(f.cmb_Koumoku, "OnSelectionChangeCommitted", EventArgs.Empty)
                     Assert.Equal("登録番号", captions()(3))
                     Assert.DoesNotContain("登録番号", f.cmb_Koumoku.Items.Cast(Of String))
                     f.cmb_Koumoku.SelectedItem = ""
                     User.Raise(f.cmb_Koumoku, "OnSelectionChangeCommitted", EventArgs.Empty)
                     Assert.Equal("", captions()(3))
                     Assert.Contains("登録番号", f.cmb_Koumoku.Items.Cast(Of String))
                     ' A press where no column is keeps the combo on the column it was put over.
                     User.Raise(f.DG_Zousyo, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, f.DG_Zousyo.Width \ 2, f.DG_Zousyo.Height \ 2, 0))
                     f.cmb_Koumoku.SelectedItem = "受入日"
                     User.Raise(f.cmb_Koumoku, "OnSelectionChangeCommitted", EventArgs.Empty)
                     Assert.Equal("受入日", captions()(3))

                     ' Column 3 now holds 受入日, so no column has the required 登録番号 and Next stays
                     ' on page 2.
                     f.btn_Next.PerformClick()
                     Assert.Equal({"必須項目の「登録番号」が指定されていません。"}, u.Messages)
                     Assert.True(f.Panel2.Visible)
                 End Sub)
    End Sub

    <Fact>
    Public Sub A_clean_file_passes_the_check_and_its_rows_are_imported_under_new_IDs()
        ' The only existing ID, 4, is in Ｔ＿図書詳細, and both tables are expected to continue at 5, 6,
        ' 7.
        Db.Exec("INSERT INTO Ｔ＿図書詳細 (ID, 書名) VALUES (4, '既存')")
        User.Run(Sub(u)
                     Dim f = Started(u, Three)
                     Checked(f)
                     Assert.Contains("ｴﾗｰは確認されませんでした", f.txt_Log.Text)
                     Assert.True(f.btn_Next.Enabled)
                     ' No duplicate numbers, so the 更新 choice stays hidden; Ok is queued for the
                     ' completion message, after which the wizard is gone.
                     Assert.False(f.rb_Up.Visible)
                     u.Answers(User.Ok)
                     f.btn_Next.PerformClick()
                     Assert.Equal({"取り込みが終了しました。"}, u.Messages)
                     Assert.True(f.IsDisposed)
                 End Sub)
        Dim books = Db.Query("SELECT ID, 登録番号, 請求番号, 分類, 受入日 FROM Ｔ＿図書 ORDER BY ID")
        Dim details = Db.Query("SELECT ID, ISBN, 書名, 出版社, 版年 FROM Ｔ＿図書詳細 WHERE ID > 4 ORDER BY ID")
        Assert.Equal({5L, 6L, 7L}, books.Rows.Cast(Of DataRow).Select(Function(r) r("ID")))
        Assert.Equal({5L, 6L, 7L}, details.Rows.Cast(Of DataRow).Select(Function(r) r("ID")))
        ' 請求番号 joins the row's parts with spaces and ends in 1, 2 and 3 for the three rows.
        Assert.Equal({"913.6 1", "913.6 2", "913.6 3"}, books.Rows.Cast(Of DataRow).Select(Function(r) r("請求番号")))
        Assert.Equal("9", books.Rows(0)("分類"))
        ' 受入日 is expected to be today's date.
        Assert.Equal(Today, CDate(books.Rows(0)("受入日")))
        ' The ten-digit ISBN read on page 1 is stored in its thirteen-digit form, and 版年 is stored
        ' as a number.
        Assert.Equal("9784123456784", details.Rows(0)("ISBN"))
        Assert.Equal("坊っちゃん副題第2巻", details.Rows(1)("書名"))
        Assert.Equal(1999L, details.Rows(2)("版年"))
    End Sub

    <Fact>
    Public Sub A_broken_rule_is_written_to_SP_ERR_1_and_stops_the_import()
        ' Deleted first so the read below sees only this run's log.
        Dim log As String = OnDesktop("SP_ERR_1.txt")
        File.Delete(log)
        User.Run(Sub(u)
                     Dim f = Started(u, Three)
                     ' Each edit breaks one rule: a five-character year, a full-width ISBN, "yes"
                     ' in 除籍本, text in both prices and an unreadable 受入日 in row 3.
                     f.tblDaityou.Rows(0)(16) = "20155"
                     f.tblDaityou.Rows(1)(0) = "４１２"
                     f.tblDaityou.Rows(1)(31) = "yes"
                     f.tblDaityou.Rows(2)(2) = "someday"
                     f.tblDaityou.Rows(0)(19) = "未定"
                     f.tblDaityou.Rows(1)(25) = "free"
                     Checked(f)
                     ' With errors, Next and Back are hidden so nothing can be imported; the bad
                     ' date in row 3 is blanked instead of reported, so no 3行目 entry appears.
                     Assert.False(f.btn_Next.Visible)
                     Assert.False(f.btn_Back.Visible)
                     Assert.Equal("", f.tblDaityou.Rows(2)(2))
                 End Sub)
        Dim text = File.ReadAllText(log)
        ' Each entry starts with the row's 登録番号, then the row: on empty tables row 1 gets number
        ' 1.
        Assert.Contains("1    1行目" & vbCrLf & "・「出版年」で入力可能な文字数は、半角4文字以内です。", text)
        Assert.Contains("・「ISBN」に全角文字が入力されています。", text)
        Assert.Contains("・「除籍本」で不正な文字が入力されています。", text)
        Assert.Contains("・「本体価格」で不正な文字が入力されています。", text)
        Assert.Contains("・「受入価格」で不正な文字が入力されています。", text)
        Assert.DoesNotContain("3行目", text)
        Assert.Empty(Db.Query("SELECT ID FROM Ｔ＿図書").Rows)
    End Sub

    <Fact>
    Public Sub A_number_outside_the_range_of_T＿基本情報_is_fatal()
        ' Numbers run 1, 2, 3 on empty tables, so only row 3 falls outside 1 to 2.
        Db.Exec("UPDATE Ｔ＿基本情報 SET 蔵書スタート番号=1, 蔵書エンド番号=2")
        Dim log As String = OnDesktop("SP_ERR_1.txt")
        File.Delete(log)
        User.Run(Sub(u)
                     Dim f = Started(u, Three)
                     Checked(f)
                     Assert.False(f.btn_Next.Visible)
                 End Sub)
        Dim text = File.ReadAllText(log)
        Assert.Contains("3    3行目" & vbCrLf & "・「登録番号」が範囲外です。", text)
        Assert.DoesNotContain("2行目", text)
    End Sub

    ''' <summary>A row whose 登録番号 exists already: 更新 rewrites the stored row, 更新しない leaves it.</summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub An_existing_number_is_updated_or_left_as_chosen(ByVal update As Boolean)
        ' Existing 登録番号 50 with ID 9 in both tables; row 2 is set to 50 below.
        Db.Exec("INSERT INTO Ｔ＿図書 (ID, 登録番号, 請求番号) VALUES (9, 50, '旧')", "INSERT INTO Ｔ＿図書詳細 (ID, 書名) VALUES (9, '旧')")
        Dim log As String = OnDesktop("SP_REPETITION.txt")
        File.Delete(log)
        User.Run(Sub(u)
                     Dim f = Started(u, Three)
                     f.tblDaityou.Rows(1)(1) = "50"
                     Checked(f)
                     ' The duplicate is reported on page 3, together with the 更新 and 更新しない
                     ' choices.
                     Assert.Contains("[ 1 ]件の登録番号のﾃﾞｰﾀが既存のﾃﾞｰﾀと重複しています。", f.txt_Log.Text)
                     Assert.True(f.rb_Up.Visible AndAlso f.rb_NoUp.Visible)
                     If update Then f.rb_Up.Checked = True Else f.rb_NoUp.Checked = True
                     u.Answers(User.Ok)
                     f.btn_Next.PerformClick()
                 End Sub)
        ' The entry starts with 50 because row 2 carries that number.
        Assert.Contains("50    2行目" & vbCrLf & "・「登録番号」が重複しています。", File.ReadAllText(log))
        Assert.Equal(If(update, "913.6 2", "旧"), Db.Query("SELECT 請求番号 FROM Ｔ＿図書 WHERE 登録番号=50").Rows(0)(0))
        Assert.Equal(If(update, "坊っちゃん副題第2巻", "旧"), Db.Query("SELECT 書名 FROM Ｔ＿図書詳細 WHERE ID=9").Rows(0)(0))
        ' Either way Ｔ＿図書 ends with three rows: the existing one plus rows 1 and 3, while row 2
        ' only rewrites or leaves ID 9.
        Assert.Equal(3, Db.Query("SELECT ID FROM Ｔ＿図書").Rows.Count)
    End Sub

    <Fact>
    Public Sub 請求番号_is_built_from_the_parts_that_each_row_has()
        User.Run(Sub(u)
                     Dim f = Started(u, Three)
                     ' "A:図書" splits at the colon into 媒体種別CD and 媒体種別, and A leads 請求番号; ナ
                     ' follows 分類. Row 2 has neither, giving "913.6 2" and empty strings.
                     f.tblDaityou.Rows(0)(11) = "A:図書"
                     f.tblDaityou.Rows(0)(13) = "ナ"
                     Checked(f)
                     u.Answers(User.Ok)
                     f.btn_Next.PerformClick()
                 End Sub)
        Dim books = Db.Query("SELECT 請求番号, 媒体種別CD, 媒体種別 FROM Ｔ＿図書 ORDER BY 登録番号")
        Assert.Equal({"A 913.6 ナ 1", "A", "図書"}, books.Rows(0).ItemArray)
        Assert.Equal({"913.6 2", "", ""}, books.Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub 取込_reads_checks_and_imports_in_one_go()
        User.Run(Sub(u)
                     Dim f = Started(u, Three)
                     ' Pick answers the file dialog that 取込 opens again; Ok answers its completion
                     ' message.
                     u.Answers(User.Pick(Three), User.Ok)
                     f.btn_Torikomi.PerformClick()
                     Assert.Equal({"取り込みが終了しました。"}, u.Messages)
                     Assert.NotEqual(0, f.cmb_Koumoku.Width)
                 End Sub)
        Assert.Equal(3, Db.Query("SELECT ID FROM Ｔ＿図書").Rows.Count)
        Assert.Equal(3, Db.Query("SELECT ID FROM Ｔ＿図書詳細").Rows.Count)
    End Sub

    <Fact>
    Public Sub 取込_without_the_database_offers_参照_and_imports_nothing()
        User.Run(Sub(u)
                     Dim f = Started(u, Three)
                     ' The catalog is away only during the click; afterwards the wizard stays open
                     ' and nothing was written.
                     Using Db.Moved(Path.Combine(Server.DataDir, "away.mdf"))
                         f.btn_Torikomi.PerformClick()
                     End Using
                     Assert.Equal({CannotConnect}, u.Messages)
                     Assert.False(f.IsDisposed)
                     Assert.True(f.but_Path.Enabled)
                 End Sub)
        Assert.Empty(Db.Query("SELECT ID FROM Ｔ＿図書").Rows)
    End Sub

    <Fact>
    Public Sub A_new_row_with_no_detail_column_mapped_still_gets_its_detail_record()
        User.Run(Sub(u)
                     Dim f = Started(u, Three)
                     ' Only column 1 is mapped, as 登録番号, with no fixed layout; both tables still
                     ' get IDs 1, 2, 3.
                     f.btn_Next.PerformClick()
                     Dim header = f.DG_Zousyo.GetCellBounds(0, 1)
                     User.Raise(f.DG_Zousyo, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, header.Left + 5, header.Top - 5, 0))
                     f.cmb_Koumoku.SelectedItem = "登録番号"
                     User.Raise(f.cmb_Koumoku, "OnSelectionChangeCommitted", EventArgs.Empty)
                     f.btn_Next.PerformClick()
                     u.Answers(User.Ok)
                     f.btn_Next.PerformClick()
                     Assert.Equal({"取り込みが終了しました。"}, u.Messages)
                 End Sub)
        Assert.Equal({1L, 2L, 3L}, Db.Query("SELECT ID FROM Ｔ＿図書詳細 ORDER BY ID").Rows.Cast(Of DataRow).Select(Function(r) r("ID")))
    End Sub

    <Fact>
    Public Sub 参照_opens_a_picked_database_file_and_the_wizard_imports_into_it()
        Dim picked As String = Path.Combine(Server.DataDir, "picked.mdf")
        Using Db.Moved(picked)
            User.Run(Sub(u)
                         Dim f As New frm_zTorikomiw
                         f.Show()
                         u.Answers(User.Pick(Three))
                         f.but_Path.PerformClick()
                         ' Start-up fails to connect, then picking the data file as a database
                         ' fails too, giving two messages. The second 参照 picks the moved catalog,
                         ' then the data file.
                         Assert.Equal({CannotConnect, CannotConnect}, u.Messages)
                         Assert.True(f.but_Path.Enabled)
                         u.Answers(User.Pick(picked), User.Pick(Three))
                         f.but_Path.PerformClick()
                         Assert.False(f.but_Path.Enabled)
                         Assert.Equal(picked, f.lbl_Path.Text)
                         Assert.Equal(3, f.tblDaityou.Rows.Count)
                         Checked(f)
                         u.Answers(User.Ok)
                         f.btn_Next.PerformClick()
                         Assert.Equal("取り込みが終了しました。", u.Messages.Last())
                     End Sub)
        End Using
        ' Once the catalog file is back in place, Ｔ＿図書 holds three rows, so the import went into
        ' the picked file.
        Assert.Equal(3, Db.Query("SELECT ID FROM Ｔ＿図書").Rows.Count)
    End Sub

    <Fact>
    Public Sub MAX_TourokuNo_and_M_ID_read_the_tables_and_report_a_failing_statement()
        User.Run(Sub(u)
                     Dim f = Started(u, Three)
                     ' On empty tables the largest 登録番号 is 0 and the next ID is 1; after adding ID
                     ' 3 with number 120 they are 120 and 4.
                     Assert.Equal(0L, PrivateMember(f, "MAX_TourokuNo"))
                     Assert.Equal(1, PrivateMember(f, "M_ID"))
                     Db.Exec("INSERT INTO Ｔ＿図書 (ID, 登録番号) VALUES (3, 120)", "INSERT INTO Ｔ＿図書詳細 (ID) VALUES (3)")
                     Assert.Equal(120L, PrivateMember(f, "MAX_TourokuNo"))
                     Assert.Equal(4, PrivateMember(f, "M_ID"))
                     ' Renaming the table makes the query fail: 0 comes back and the server's
                     ' error text is shown. The Finally puts the table back for later tests.
                     Db.Exec("ALTER TABLE Ｔ＿図書 RENAME TO gone")
                     Try
                         Assert.Equal(0L, PrivateMember(f, "MAX_TourokuNo"))
                     Finally
                         Db.Exec("ALTER TABLE gone RENAME TO Ｔ＿図書")
                     End Try
                     Assert.Contains("no such table", u.Messages.Single())
                 End Sub)
    End Sub
End Class
