''' <summary>The wizard's jobs, run through its own handlers as a user runs them.</summary>
<Collection("wizard")>
Public Class WizardTests
    Private Const CannotConnect As String = "スクールプロデータベースに接続出来ません"
    Private ReadOnly Three As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data/three.dat")

    Public Sub New()
        Db.Reset()
    End Sub

    Private Shared Function Private_(ByVal f As frm_zTorikomiw, ByVal name As String) As Object
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim m = GetType(frm_zTorikomiw).GetMethod(name, flags)
        If m IsNot Nothing Then Return m.Invoke(f, Nothing)
        Return GetType(frm_zTorikomiw).GetField(name, flags).GetValue(f)
    End Function

    ''' <summary>Starts the wizard as the program does and reads the file; page 1 is shown.</summary>
    Private Shared Function Started(ByVal u As User, ByVal file As String) As frm_zTorikomiw
        u.Answers(User.Pick(file))
        Dim f As New frm_zTorikomiw
        f.Show()
        Return f
    End Function

    ''' <summary>The user ticks the fixed layout on page 2 and goes on to the check on page 3.</summary>
    Private Shared Sub Checked(ByVal f As frm_zTorikomiw)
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
                         Assert.Equal({CannotConnect}, u.Messages)
                         Assert.True(f.but_Path.Enabled)
                         Assert.Equal(0, f.tblDaityou.Rows.Count)
                     End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub Reading_a_file_gives_one_row_a_record_numbered_on_from_the_largest()
        Db.Exec("INSERT INTO Ｔ＿図書 (ID, 登録番号) VALUES (7, 41)")
        User.Run(Sub(u)
                     Dim f = Started(u, Three)
                     Assert.False(f.but_Path.Enabled)
                     Assert.Equal(3, f.tblDaityou.Rows.Count)
                     Dim r = f.tblDaityou.Rows(0)
                     Assert.Equal({"42", "43", "44"}, f.tblDaityou.Rows.Cast(Of DataRow).Select(Function(x) CStr(x(1))))
                     Assert.Equal("4123456789", r(0))
                     Assert.Equal("吾輩は猫である副題第1巻", r(3))
                     Assert.Equal("夏目漱石 著", r(9))
                     Assert.Equal("913.6", r(12))
                     Assert.Equal("1", r(14))
                     Assert.Equal("岩波書店", r(15))
                     Assert.Equal("2015", r(16))
                     Assert.Equal("1800", r(19))
                     Assert.Equal(" 作品一 作品 二", r(21))
                     Assert.Equal("注記です", r(30))
                 End Sub)
    End Sub
End Class
