''' <summary>The MC module's jobs for the program's other callers, and the form's public checks.</summary>
<Collection("wizard")>
Public Class ModuleTests
    ''' <summary>
    ''' The Database folder under Application.StartupPath, where these tests put pass.xml and
    ''' past-year files for MC.Str to find.
    ''' </summary>
    Private ReadOnly Beside As String = Path.Combine(Application.StartupPath, "Database")

    <Fact>
    Public Sub Connection_strings_carry_the_server_the_catalog_and_pass_xml_s_password()
        Directory.CreateDirectory(Beside)
        Dim pass As String = Path.Combine(Beside, "pass.xml")
        Assert.Equal("YOUR_PASSWORD", MC.Str.Getpass())
        ' Two Password elements: the last, "secret", is expected to win.
        File.WriteAllText(pass, "<Setting><Password>old</Password><Password>secret</Password></Setting>")
        Try
            Assert.Equal("secret", MC.Str.Getpass())
        Finally
            ' Deleted at once so the connection strings below, and later tests, see the default
            ' password again.
            File.Delete(pass)
        End Try
        Assert.Equal("Data Source = (local)\SQLEXPRESS;Initial Catalog = Sp_dbv50sql;User ID = sa;Password = YOUR_PASSWORD;", MC.Str.GetServerConnection())
        Assert.Equal("Data Source = (local)\SQLEXPRESS;Initial Catalog = 未返却図書sql;User ID = sa;Password = YOUR_PASSWORD;", MC.Str.oldConnection())
        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0; Data Source = C:\a.mdb;", MC.Str.GetMDBConnection("C:\a.mdb"))
    End Sub

    <Fact>
    Public Sub Past_year_databases_are_listed_from_the_server_and_from_the_Database_folder()
        ' The live catalog copied under a past-year name gives the server a second catalog that
        ' really opens. The .mdf beside it is left empty and is expected only by name.
        Dim past As String = Path.Combine(Server.DataDir, "sp_dbv50_old2019.db")
        File.Copy(Path.Combine(Server.DataDir, "Sp_dbv50sql.db"), past)
        Dim pastFile As String = Path.Combine(Beside, "sp_dbv50_old2019.mdf")
        Directory.CreateDirectory(Beside)
        File.WriteAllText(pastFile, "")
        Try
            Dim found = MC.Str.GetKanendo_Connection()
            ' Only the past-year catalog is listed, not Sp_dbv50sql itself.
            Assert.Equal({"Data Source = (local)\SQLEXPRESS;Initial Catalog = sp_dbv50_old2019;User ID = sa;Password = YOUR_PASSWORD;"}, found.Cast(Of String))
            Using cn As New SqlClient.SqlConnection(CStr(found(0)))
                cn.Open()
            End Using
            ' GetFullPath lets a relative path from GetKanendo_Path still match.
            Assert.Equal({pastFile}, MC.Str.GetKanendo_Path().Cast(Of String).Select(Function(f) Path.GetFullPath(f)))
        Finally
            File.Delete(past)
            File.Delete(pastFile)
        End Try
    End Sub

    <Fact>
    Public Sub A_catalog_that_can_not_be_reached_is_reported()
        Using Db.Moved(Path.Combine(Server.DataDir, "away.mdf"))
            User.Run(Sub(u)
                         ' Both lookups run on a UI thread because each reports the missing
                         ' catalog in a message box, which the ticker closes; two failures give
                         ' two messages, each naming the catalog.
                         Assert.Null(MC.Str.GetKanendo_Connection())
                         Assert.False(MC.Str.GetCD_FLG())
                         Assert.Equal(2, u.Messages.Count)
                         Assert.All(u.Messages, Sub(m) Assert.Contains("Sp_dbv50sql", m))
                     End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub The_flags_are_read_from_T＿基本情報()
        ' Reset on both sides so earlier and later tests see both flags at 0.
        Db.Reset()
        Assert.False(MC.Str.GetCD_FLG())
        Assert.False(MC.Str.GetCute_CD_FLG())
        Db.Exec("UPDATE Ｔ＿基本情報 SET CD有無=1, Cute_CD=1")
        Assert.True(MC.Str.GetCD_FLG())
        Assert.True(MC.Str.GetCute_CD_FLG())
        Db.Reset()
    End Sub

    <Fact>
    Public Sub WHERE_clauses_are_joined_and_built()
        ' Empty entries are dropped and no connector leads or trails: {"a=1", "", "b=2"} gives
        ' "a=1 and b=2".
        Assert.Equal("a=1 and b=2", MC.Str.ConvWhereAddOfAnd(New ArrayList From {"a=1", "", "b=2"}))
        Assert.Equal("a=1 or b=2", MC.Str.ConvWhereAddOfOr(New ArrayList From {"", "a=1", "b=2"}))
        Assert.Equal("", MC.Str.ConvWhereAddOfAnd(New ArrayList))
        Assert.Equal(" = 'O''Brien' ", MC.Str.ConvWhereCondition("O'Brien"))
        ' Full-width ＊ and ？ become the LIKE wildcards % and _.
        Assert.Equal(" like '%猫_' ", MC.Str.ConvWhereCondition("＊猫？"))
        Assert.Equal(" between '1' and '9' ", MC.Str.ConvWhereCondition("1", "9"))
        Assert.Equal(" between '9' and '9' ", MC.Str.ConvWhereCondition("9", "9"))
        ' A lone lower bound with ">" becomes ">=". A blank first value with a second one gives
        ' equality on the second, and two blanks give "".
        Assert.Equal(" >= '5' ", MC.Str.ConvWhereCondition("5", Nothing, ">"))
        Assert.Equal(" = '5' ", MC.Str.ConvWhereCondition(" ", "5"))
        Assert.Equal("", MC.Str.ConvWhereCondition(Nothing, "  "))
    End Sub

    <Fact>
    Public Sub Dates_convert_between_eras_slashes_and_wareki()
        ' Eight-digit western dates and seven-digit era dates convert both ways; an impossible
        ' date, a wrong length or Nothing gives "".
        Assert.Equal("4010108", MC.Str.convertEra("19890108"))
        Assert.Equal("19890108", MC.Str.convertEra("4010108"))
        Assert.Equal("", MC.Str.convertEra("19891332"))
        Assert.Equal("", MC.Str.convertEra("123"))
        Assert.Equal("", MC.Str.convertEra(Nothing))
        Assert.Equal("2015/03/01", MC.Str.convertSlash("20150301"))
        ' Slashed input with single-digit parts comes back zero-padded to eight digits.
        Assert.Equal("20150301", MC.Str.convertSlash("2015/3/1"))
        Assert.Equal("", MC.Str.convertSlash("20151301"))
        Assert.Equal("", MC.Str.convertSlash(""))
        Assert.Equal("", MC.Str.convertSlash("2701011"))
        Assert.Equal("平成01年01月08日", MC.Str.GetWareki(New DateTime(1989, 1, 8)))
    End Sub

    <Fact>
    Public Sub Text_and_key_helpers()
        Assert.True(MC.Str.IsNull(Nothing))
        Assert.True(MC.Str.IsNull(" "))
        Assert.False(MC.Str.IsNull("a"))
        ' Full-width characters count two and half-width katakana one: 図書A is 2+2+1 = 5.
        Assert.Equal(5, MC.Str.LenByte("図書A"))
        Assert.Equal(3, MC.Str.LenByte("ｱｲｳ"))
        User.Run(Sub(u)
                     Dim f As New Form
                     Dim box As New ComboBox With {.Text = "ab"}
                     Dim inner As New Panel
                     Dim first As New TextBox With {.Name = "first"}
                     Dim second As New TextBox With {.Name = "second", .ReadOnly = True}
                     Dim third As New TextBox With {.Name = "third"}
                     inner.Controls.AddRange({first, second, third})
                     f.Controls.AddRange({box, inner})
                     ' Shown so the controls have handles and can take focus.
                     f.Show()
                     box.SelectionStart = 2
                     box.SelectionLength = 0
                     Dim key As New KeyPressEventArgs("c"c)
                     ' The caret sits at the end with nothing selected; the upper-cased key is
                     ' inserted there and Handled is set so the original key is not added too.
                     MC.Str.To_Upper(box, key)
                     Assert.Equal("abC", box.Text)
                     Assert.True(key.Handled)
                     box.SelectionStart = 0
                     box.SelectionLength = 1
                     ' The selected first character is replaced: "abC" becomes "xbC".
                     MC.Str.To_Lower(box, New KeyPressEventArgs("X"c))
                     Assert.Equal("xbC", box.Text)
                     Dim quote As New KeyPressEventArgs("'"c)
                     MC.Str.To_Upper(box, quote)
                     Assert.True(quote.Handled)
                     box.MaxLength = 3
                     Dim full As New KeyPressEventArgs("d"c)
                     ' At MaxLength the key is left to the box: Handled stays False.
                     MC.Str.To_Upper(box, full)
                     Assert.False(full.Handled)

                     ' third sits inside a Panel, so the search has to go into nested containers.
                     Assert.Same(third, MC.Ctr.FindControl(f, "third"))
                     Assert.Null(MC.Ctr.FindControl(f, "none"))

                     first.Focus()
                     ' A key other than Enter leaves focus where it is.
                     MC.Ctr.Move_Enter(f, Keys.A)
                     Assert.Same(first, f.ActiveControl)
                     ' The move is done before the last call, user32's SystemParametersInfo, which Mono lacks.
                     Assert.ThrowsAny(Of Exception)(Sub() MC.Ctr.Move_Enter(f, Keys.Enter))
                     ' Enter skipped the read-only second box and landed on third.
                     Assert.Same(third, f.ActiveControl)
                 End Sub)
    End Sub

    <Fact>
    Public Sub The_form_checks_hiragana_katakana_and_kanji()
        User.Run(Sub(u)
                     ' Only constructed, not shown, so no start-up dialogs need answering.
                     Dim f As New frm_zTorikomiw
                     Assert.True(f.Chk_Hiragana("ひらがな"))
                     Assert.False(f.Chk_Hiragana("カタカナ"))
                     ' The long-vowel mark ー counts as katakana; a single hiragana character fails
                     ' the kanji check.
                     Assert.True(f.Chk_Katakana("カタカナー"))
                     Assert.False(f.Chk_Katakana("漢字"))
                     Assert.True(f.Chk_Kanji("漢字"))
                     Assert.False(f.Chk_Kanji("漢じ"))
                 End Sub)
    End Sub
End Class
