' Shared helpers for a Windows Forms program. The Str module builds SQL Server and Jet connection
' strings from one set of module-level credentials, reads flag columns and lists archive databases
' or files, turns user input into SQL WHERE fragments, converts between Gregorian and Japanese-era
' date strings, and filters combo-box key presses. The Ctr module moves focus on Enter or the
' arrow keys and finds controls by name. The Str fields are set once, when the module is first
' used, so every connection helper shares the password read from the XML file at that moment.
' Database errors are shown to the user in a message box instead of being thrown.
Namespace MC
Module Str
    Dim passFILENAME As String = Application.StartupPath & "\Database\pass.xml"
    Dim SeverPath As String = Application.StartupPath
    Dim SvrConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" + SeverPath + "\Database\Sp_dbv50.mdb"

    ''' <summary>
    ''' Password is filled by Getpass during module initialization, and module fields initialize in
    ''' declaration order. passFILENAME must therefore stay declared above this line, or Getpass
    ''' would see no path and fall back to its default.
    ''' </summary>
    Dim ServerName As String = "(local)\SQLEXPRESS", UserID As String = "sa", Password As String = Getpass()
    ''' <summary>
    ''' Scans every node of the XML file, and each element named Password overwrites the result. The
    ''' last such element in the document wins, and a file with none yields an empty string. When
    ''' the file is absent, a fixed fallback is returned.
    ''' </summary>
    Function Getpass() As String
        Getpass = ""
        If System.IO.File.Exists(passFILENAME) = True Then
            Dim xmlRead As New Xml.XmlTextReader(passFILENAME)
            Do While xmlRead.Read() = True
                If xmlRead.LocalName = "Password" Then
                    Getpass = xmlRead.ReadString()
                End If
            Loop
            xmlRead.Close()
        Else
            Getpass = "YOUR_PASSWORD"
        End If
    End Function
    ''' <summary>
    ''' This and oldConnection use the same server, user and password fields and differ only in the
    ''' catalog name.
    ''' </summary>
    Public Function GetServerConnection() As String
        Dim DatabaseName As String = "Sp_dbv50sql"
        Return "Data Source = " & ServerName & ";Initial Catalog = " & DatabaseName & ";User ID = " & UserID & ";Password = " & Password & ";"
    End Function
    Public Function oldConnection() As String
        Dim DatabaseName As String = "未返却図書sql"
        Return "Data Source = " & ServerName & ";Initial Catalog = " & DatabaseName & ";User ID = " & UserID & ";Password = " & Password & ";"
    End Function
    ''' <summary>
    ''' Builds a Jet OLE DB connection string for whatever Access file path is given. The path is
    ''' inserted as is, without quoting.
    ''' </summary>
    Public Function GetMDBConnection(ByVal sFileName As String) As String
        Return "Provider=Microsoft.Jet.OLEDB.4.0; Data Source = " _
                                            & sFileName & ";"
    End Function
    ''' <summary>
    ''' Adds the matching files of folder first, then recurses depth first into each subfolder,
    ''' filling the caller's list in place. Errors such as a missing folder propagate to the caller.
    ''' </summary>
    Private Sub GetAllFiles(ByVal folder As String, ByVal searchPattern As String, ByRef files As ArrayList)

        '自分自身のフォルダのファイルをすべて取得する
        Dim tmpFiles() As String = System.IO.Directory.GetFiles(folder, searchPattern)
        files.AddRange(tmpFiles)

        'サブフォルダのファイルをすべて取得する
        Dim fs() As String = System.IO.Directory.GetDirectories(folder)
        For Each f As String In fs
            GetAllFiles(f, searchPattern, files)
        Next
    End Sub
    ''' <summary>
    ''' Connects through GetServerConnection, asks sys.databases for names beginning with the
    ''' archive prefix, and returns one connection string per database, built with the same server
    ''' and credentials. The Return inside the inner Try still runs both Finally blocks, which close
    ''' the reader and the connection. If opening or querying fails, a message is shown and the
    ''' function ends without a Return, so the caller gets Nothing rather than an empty list.
    ''' </summary>
    Public Function GetKanendo_Connection() As ArrayList
        Dim DBARR As New ArrayList
        Dim sqlConnection1 As New SqlClient.SqlConnection
        Dim sqlComd As New SqlClient.SqlCommand
        Dim R As SqlClient.SqlDataReader = Nothing
        Dim sDBname As String = ""
        Try
            sqlConnection1.ConnectionString = GetServerConnection()
            sqlConnection1.Open()
            Try
                Dim strSQL As String = "SELECT name FROM sys.databases WHERE name LIKE 'sp_dbv50_old%'"
                With sqlComd
                    .Connection = sqlConnection1
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    R = .ExecuteReader()
                End With
                Do While R.Read
                    sDBname = R("name")
                    DBARR.Add("Data Source = " & ServerName & ";Initial Catalog = " & sDBname & ";User ID = " & UserID & ";Password = " & Password & ";")
                Loop
                Return DBARR
            Catch ex As Exception
                MessageBox.Show(ex.Message & "mdl_Common:GetCD_FLG")
                If R Is Nothing = False Then R.Close()
                sqlComd.Dispose()
                If sqlConnection1.State <> ConnectionState.Closed Then sqlConnection1.Close()
                sqlConnection1.Dispose()
            Finally
                If R Is Nothing = False Then R.Close()
                sqlComd.Dispose()
            End Try
        Catch ex As Exception
            MessageBox.Show(ex.Message & "mdl_Common:GetCD_FLG")
            If sqlConnection1.State <> ConnectionState.Closed Then sqlConnection1.Close()
            sqlConnection1.Dispose()
        Finally
            If sqlConnection1.State <> ConnectionState.Closed Then sqlConnection1.Close()
            sqlConnection1.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Uses the same archive prefix as GetKanendo_Connection but matches it against file names
    ''' under the Database folder beside the executable, including subfolders. The list holds full
    ''' file paths.
    ''' </summary>
    Public Function GetKanendo_Path() As ArrayList
        Dim DBARR As New ArrayList
        Dim ALL_PATH As String = SeverPath & "\Database"
        GetAllFiles(ALL_PATH, "sp_dbv50_old*", DBARR)
        Return DBARR
    End Function

    '**********************CD有無フラグの設定
    Public Function GetCD_FLG() As Boolean
        ' Only the first row of the queried table is read. The result is True only when that row's
        ' column equals 1, and it stays False when there is no row or when any step fails (the
        ' error is shown first).
        Dim sqlConnection1 As New SqlClient.SqlConnection
        Dim sqlComd As New SqlClient.SqlCommand
        Dim R As SqlClient.SqlDataReader = Nothing
        Dim strSQL As String = ""
        GetCD_FLG = False
        Try
            sqlConnection1.ConnectionString = GetServerConnection()
            sqlConnection1.Open()
            Try
                strSQL = "SELECT CD有無 FROM Ｔ＿基本情報"
                With sqlComd
                    .Connection = sqlConnection1
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    R = .ExecuteReader()
                End With
                If R.Read = True Then
                    If R("CD有無") = 1 Then GetCD_FLG = True
                End If

            Catch ex As Exception
                MessageBox.Show(ex.Message & "mdl_Common:GetCD_FLG")
                If R Is Nothing = False Then R.Close()
                sqlComd.Dispose()
                If sqlConnection1.State <> ConnectionState.Closed Then sqlConnection1.Close()
                sqlConnection1.Dispose()
            Finally
                If R Is Nothing = False Then R.Close()
                sqlComd.Dispose()
            End Try
        Catch ex As Exception
            MessageBox.Show(ex.Message & "mdl_Common:GetCD_FLG")
            If sqlConnection1.State <> ConnectionState.Closed Then sqlConnection1.Close()
            sqlConnection1.Dispose()
        Finally
            If sqlConnection1.State <> ConnectionState.Closed Then sqlConnection1.Close()
            sqlConnection1.Dispose()
        End Try

    End Function
    '**********************カセットテープCDフラグの設定
    Public Function GetCute_CD_FLG() As Boolean
        ' Follows the same pattern as GetCD_FLG but reads the Cute_CD column.
        Dim sqlConnection1 As New SqlClient.SqlConnection
        Dim sqlComd As New SqlClient.SqlCommand
        Dim R As SqlClient.SqlDataReader = Nothing
        Dim strSQL As String = ""

        'DB取得処理（DATABASEとパスワードをセットし、オープンするだけ)

        GetCute_CD_FLG = False

        Try
            sqlConnection1.ConnectionString = GetServerConnection()
            sqlConnection1.Open()

            Try
                strSQL = "SELECT Cute_CD FROM Ｔ＿基本情報"
                With sqlComd
                    .Connection = sqlConnection1
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    R = .ExecuteReader()
                End With
                If R.Read = True Then
                    If R("Cute_CD") = 1 Then GetCute_CD_FLG = True
                End If

            Catch ex As Exception
                MessageBox.Show(ex.Message & "mdl_Common:GetCute_CD_FLG")

                If R Is Nothing = False Then R.Close()
                sqlComd.Dispose()

                If sqlConnection1.State <> ConnectionState.Closed Then sqlConnection1.Close()
                sqlConnection1.Dispose()
            Finally
                If R Is Nothing = False Then R.Close()
                sqlComd.Dispose()
            End Try
        Catch ex As Exception
            MessageBox.Show(ex.Message & "mdl_Common:GetCute_CD_FLG")

            If sqlConnection1.State <> ConnectionState.Closed Then sqlConnection1.Close()
            sqlConnection1.Dispose()
        Finally
            If sqlConnection1.State <> ConnectionState.Closed Then sqlConnection1.Close()
            sqlConnection1.Dispose()
        End Try

    End Function

    '********'where条件をand連結にして返す
    Public Function ConvWhereAddOfAnd(ByVal AL As ArrayList) As String
        ' While the result is still empty an item is simply appended, and once it has text, empty
        ' or Nothing items are skipped. Leading blanks therefore vanish as well: {"", "a=1", "",
        ' "b=2"} gives "a=1 and b=2", and an all-empty list gives "". Items are joined as they
        ' stand, without parentheses.
        ConvWhereAddOfAnd = ""
        For i As Integer = 0 To AL.Count - 1
            Dim strSql As String = AL(i)
            If ConvWhereAddOfAnd = "" Then
                ConvWhereAddOfAnd = ConvWhereAddOfAnd & strSql
            Else
                '両方データがある場合
                If ConvWhereAddOfAnd <> "" And strSql <> "" Then
                    ConvWhereAddOfAnd = ConvWhereAddOfAnd & " and " & strSql
                End If
            End If
        Next
    End Function
    '********'where条件をOr連結にして返す
    Public Function ConvWhereAddOfOr(ByVal AL As ArrayList) As String
        ' Uses the same joining rule with " or ". Because SQL binds and before or and nothing is
        ' parenthesized here, a caller mixing this result with and-joined conditions has to wrap
        ' it.
        ConvWhereAddOfOr = ""
        For i As Integer = 0 To AL.Count - 1
            Dim strSql As String = AL(i)
            If ConvWhereAddOfOr = "" Then
                ConvWhereAddOfOr = ConvWhereAddOfOr & strSql
            Else
                '両方データがある場合
                If ConvWhereAddOfOr <> "" And strSql <> "" Then
                    ConvWhereAddOfOr = ConvWhereAddOfOr & " or " & strSql
                End If
            End If
        Next
    End Function

    '********'where条件を作成
    Public Function ConvWhereCondition(ByVal strA As String, Optional ByVal strB As String = Nothing, Optional ByVal strC As String = Nothing) As String
        ' Returns only the operator-and-value tail of a condition; the caller writes the column
        ' before it. strA is the value or range start, strB the optional range end, and strC text
        ' placed directly before the equals sign.
        Dim strWhere As String = "", strTemp As String = ""

        ' A blank strA (Nothing, empty or white space, as IsNull decides) is replaced by strB as a
        ' single value. If both are blank, no condition is produced.
        If IsNull(strA) Then
            If IsNull(strB) Then
                Return ""
            Else
                strA = strB
                strB = Nothing
            End If
        End If

        ' Both asterisk forms and the full-width percent become %, and both question-mark forms
        ' and the full-width underscore become _. Single quotes are doubled so the value stays
        ' inside its quoted literal: AB* becomes AB% and O'Neil becomes O''Neil.
        strA = strA.Replace("*", "%")
        strA = strA.Replace("＊", "%")
        strA = strA.Replace("％", "%")
        strA = strA.Replace("?", "_")
        strA = strA.Replace("？", "_")
        strA = strA.Replace("＿", "_")
        strA = strA.Replace("'", "''")

        If IsNull(strB) = False Then
            strB = strB.Replace("*", "%")
            strB = strB.Replace("＊", "%")
            strB = strB.Replace("％", "%")
            strB = strB.Replace("?", "_")
            strB = strB.Replace("？", "_")
            strB = strB.Replace("＿", "_")
            strB = strB.Replace("'", "''")
            ' With two bounds the result is a between range. The translated % and _ inside it are
            ' compared as ordinary characters, because between does not treat them as wildcards.
            strWhere = " between '" + strA + "' and '" + strB + "' "

        ElseIf IsNull(strA) = False Then

            ' Any % or _ switches to like, including one the user typed directly. Otherwise an
            ' equality is built; for example, value x with strC set to name gives name= 'x' with a
            ' space on each side.
            Dim HasWildcard As Boolean = strA.IndexOf("%") >= 0 Or strA.IndexOf("_") >= 0
            If HasWildcard = True Then
                strWhere = " like '" + strA + "' "
            Else
                If IsNull(strC) = False Then
                    strWhere = " " + strC + "= '" + strA + "' "
                Else
                    strWhere = " = '" + strA + "' "
                End If
            End If

        End If

        Return strWhere

    End Function
    ''' <summary>
    ''' The direction depends on input length. Seven characters are read as era number, two-digit
    ''' era year, month and day, and turned into Gregorian yyyyMMdd. Eight characters are read as
    ''' Gregorian yyyyMMdd and turned into that seven-character era form, with era numbers as .NET
    ''' JapaneseCalendar counts them. Blank input, any other length, non-digits or an impossible
    ''' date give an empty string.
    ''' </summary>
    Public Function convertEra(ByVal strDate As String) As String
        Dim strReturn As String = ""
        If IsNull(strDate) = False Then
            Try
                Dim Jyear As Integer
                Dim month As Integer
                Dim day As Integer
                Dim gengo As Integer
                Dim sTkDate As String = strDate
                Dim cal As New System.Globalization.JapaneseCalendar()
                Dim dt As DateTime
                Select Case sTkDate.Length
                    Case 7
                        '和暦
                        gengo = Integer.Parse(sTkDate.Substring(0, 1))
                        Jyear = Integer.Parse(sTkDate.Substring(1, 2))
                        month = Integer.Parse(sTkDate.Substring(3, 2))
                        day = Integer.Parse(sTkDate.Substring(5, 2))

                        ' ToDateTime takes the era number as its last argument and throws for a
                        ' date that does not exist in that era year; the Catch turns that into an
                        ' empty result.
                        dt = cal.ToDateTime(Jyear, month, day, 0, 0, 0, 0, gengo)
                        strReturn = dt.ToString("yyyyMMdd")
                    Case 8
                        Jyear = Integer.Parse(sTkDate.Substring(0, 4))
                        month = Integer.Parse(sTkDate.Substring(4, 2))
                        day = Integer.Parse(sTkDate.Substring(6, 2))

                        dt = New DateTime(Jyear, month, day)
                        gengo = cal.GetEra(dt)
                        Jyear = cal.GetYear(dt)
                        month = cal.GetMonth(dt)
                        ' Era year and month are padded to two digits. The day number is the same
                        ' in both calendars, so it is taken straight from dt.
                        strReturn = gengo.ToString() + Jyear.ToString("00") + month.ToString("00") + dt.ToString("dd")
                End Select
            Catch
                strReturn = ""
            End Try
        Else
            strReturn = ""
        End If
        Return strReturn
    End Function
    ''' <summary>
    ''' Also toggles between formats. Text without a slash is treated as yyyyMMdd and returned as
    ''' yyyy/MM/dd, while text with a slash is parsed and returned as yyyyMMdd. Invalid dates give
    ''' an empty string, and IsDate and DateTime.Parse follow the current culture.
    ''' </summary>
    Public Function convertSlash(ByVal strDate As String) As String
        Dim sTkDate As String = strDate
        If IsNull(sTkDate) = True Then
            Return ""
        End If

        Dim nPos As Integer
        nPos = sTkDate.IndexOf("/", 0)
        If nPos = -1 Then
            ' Without a slash the input needs eight characters; shorter text is no date.
            If sTkDate.Length < 8 Then Return ""
            ' Only the first eight characters are used; anything after them is dropped before
            ' validation.
            sTkDate = sTkDate.Substring(0, 4) + "/" + sTkDate.Substring(4, 2) + "/" + sTkDate.Substring(6, 2)
            If IsDate(sTkDate) = True Then
                Dim dt As DateTime = DateTime.Parse(sTkDate)
                Return dt.ToString("yyyy/MM/dd")
            Else
                Return ""
            End If
        Else
            If IsDate(sTkDate) = True Then
                Dim dt As DateTime = DateTime.Parse(sTkDate)
                Return dt.ToString("yyyyMMdd")
            Else
                Return ""
            End If
        End If

    End Function

    '***********和暦変換***********************************************************************************
    Public Function GetWareki(ByVal IN_SEIREKI As DateTime) As String
        ' gg prints the era name and yy the two-digit year within the era. That happens only
        ' because the ja-JP culture's calendar is switched to JapaneseCalendar; without the switch
        ' the Gregorian year would be printed.
        Dim WarekiCI As New System.Globalization.CultureInfo("ja-JP", True)
        WarekiCI.DateTimeFormat.Calendar = New System.Globalization.JapaneseCalendar()

        GetWareki = IN_SEIREKI.ToString("ggyy年MM月dd日", WarekiCI)
    End Function
    '***************************************************************************************************************
    Public Function IsNull(ByVal str As String) As Boolean
        ' True for Nothing, an empty string, or text made only of white space. Nothing is tested
        ' first so Trim is never called on it, and Trim also strips the full-width ideographic
        ' space.
        If IsNothing(str) = True Then
            Return True
        ElseIf (str Is String.Empty) = True Then
            Return True
        ElseIf str.Trim = "" Then
            Return True
        End If
        Return False
    End Function
    '***************************************************************************************************************
    Public Sub To_Upper(ByVal obj As ComboBox, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Meant to be called from a KeyPress handler, and a DropDownList box accepts no typing, so
        ' it is left alone. When MaxLength is nonzero and already reached, the key is left to the
        ' control; 0 means no limit, which is why the inner check exists.
        If obj.DropDownStyle = ComboBoxStyle.DropDownList Then Exit Sub
        If obj.Text.Length >= obj.MaxLength Then
            If obj.MaxLength <> 0 Then Exit Sub
        End If
        ' A letter is inserted by hand: the selection is removed, the upper-case letter is placed
        ' at the caret, and the key is marked handled so the original is not typed as well. The
        ' caret then moves past the new letter. Single and double quotes are swallowed, and every
        ' other key passes through unchanged.
        Dim c As String = e.KeyChar.ToString.ToUpper
        If c >= "A" And c <= "Z" Then
            e.Handled = True
            Dim n As Integer = obj.SelectionStart
            Dim s As String = obj.Text.Remove(n, obj.SelectionLength)
            s = s.Insert(n, c.ToUpper)
            obj.Text = s
            obj.SelectionStart = n + 1
        ElseIf c = "'" Or c = """" Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same as To_Upper but lower-cases the letter.
    ''' </summary>
    Public Sub To_Lower(ByVal obj As ComboBox, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If obj.DropDownStyle = ComboBoxStyle.DropDownList Then Exit Sub
        If obj.Text.Length >= obj.MaxLength Then
            If obj.MaxLength <> 0 Then Exit Sub
        End If
        ' The key is lower-cased before the range test, so typed capitals A to Z are accepted too
        ' and inserted as a to z.
        Dim c As String = e.KeyChar.ToString.ToLower
        If c >= "a" And c <= "z" Then
            e.Handled = True
            Dim n As Integer = obj.SelectionStart
            Dim s As String = obj.Text.Remove(n, obj.SelectionLength)
            s = s.Insert(n, c)
            obj.Text = s
            obj.SelectionStart = n + 1
        ElseIf c = "'" Or c = """" Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Counts bytes in Shift_JIS, where ASCII and half-width kana take one byte and most full-width
    ''' characters take two. For example, two ASCII letters plus one hiragana count as 4.
    ''' </summary>
    Public Function LenByte(ByVal text As String) As Integer
        LenByte = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(text)
    End Function

End Module

Module Ctr
    Private Declare Function SystemParametersInfo Lib "user32" (ByVal uAction As UInteger, ByVal uParam As UInteger, ByVal lpvParam As String, ByVal fuWinIni As UInteger) As Boolean
    ''' <summary>
    ''' Action code for the Win32 system beep setting, used only by Move_Enter.
    ''' </summary>
    Private SPI_SETBEEP As UInteger = 2

    '*************************************************************
    ' エンターキーで次のコントロールにフォーカスを移動
    ' 指定されたコントロール名はTAB順で次のコントロールへ
    ' 引数frmには、FormのオブジェクトをMeキーワードで指定してください
    ' ----
    ' Keys KeyCode = e.KeyCode
    ' MoveEnter メソッドを呼び出し
    '--------------------------------------------------------------
    Public Sub Move_Enter(ByVal frm As Form, ByVal KeyCode As System.Windows.Forms.Keys, Optional ByVal Shift As Boolean = False, Optional ByVal NotMoveEnterCtl() As String = Nothing)
        ' Only Enter, Up and Down go on. Direction comes from Shift alone, so Up moves forward
        ' just like Down unless Shift is passed.
        If KeyCode = Keys.Enter Or (KeyCode = Keys.Enter And Shift = True) Then
        ElseIf KeyCode = Keys.Down Or KeyCode = Keys.Up Then
        Else
            Exit Sub
        End If
        Dim bFoward As Boolean
        Dim i As Integer
        Dim oControl As Control
        If Shift = False Then
            'SHIFTキーを押していない時
            bFoward = True
            oControl = NextControl(frm, bFoward)

            ' Each listed name costs one extra step when the current target matches it during a
            ' walk through the list in order. A single pass therefore skips several adjacent
            ' listed controls only when the list follows the tab order, and the backward branch
            ' walks the list in reverse for the same reason.
            If IsNothing(NotMoveEnterCtl) = False Then
                For i = 0 To NotMoveEnterCtl.Length - 1
                    If oControl.Name = NotMoveEnterCtl(i) Then
                        oControl = NextControl(frm, bFoward)
                    End If
                Next
            End If
        Else
            'SHIFTキーを押しているとき
            bFoward = False
            oControl = NextControl(frm, bFoward)

            If IsNothing(NotMoveEnterCtl) = False Then
                For i = NotMoveEnterCtl.Length - 1 To 0 Step -1
                    If oControl.Name = NotMoveEnterCtl(i) Then
                        oControl = NextControl(frm, bFoward)
                    End If
                Next
            End If

        End If

        ' Passes 0 with SPI_SETBEEP, which asks Windows to turn the warning beep off, a setting
        ' not limited to this form.
        SystemParametersInfo(SPI_SETBEEP, 0, Nothing, 0)

    End Sub


    ''' <summary>
    ''' Moves focus with SelectNextControl (tab stops only, nested controls included, wrapping at
    ''' the ends) and returns the new active control. It repeats while that control is a TextBox
    ''' with ReadOnly set, so read-only boxes are stepped over. The test is on the exact type name,
    ''' so types derived from TextBox are never skipped.
    ''' </summary>
    Private Function NextControl(ByVal frm As Form, ByVal bFoward As Boolean) As Control
        ' --- ここから
        While (True)
            'メソッドの処理

            frm.SelectNextControl(frm.ActiveControl, bFoward, True, True, True)
            NextControl = frm.ActiveControl
            Dim typeName As String = NextControl.GetType.Name
            Select Case typeName

                Case "TextBox"
                    'ReadOnlyが有効なら処理したように見せる
                    If (CType(NextControl, TextBox).ReadOnly = True) Then
                        '何もしない
                    Else
                        Exit Function
                    End If
                Case Else
                    Exit Function
            End Select
        End While
        ' --- ここまで追加
    End Function

    '*************************************************************
    ' フォームにあるコントロールを名前から取得する
    ' Controlが見つかればControlが見つかる。
    ' 見つからない場合はNothingが返される
    '--------------------------------------------------------------
    Public Function FindControl(ByRef ParentsCtrl As Control, ByVal FindCtrlName As String) As Control
        'データ処理
        Dim FindCtrl As Control
        ' Searches the whole tree under ParentsCtrl and returns the first control whose name
        ' matches, or Nothing when none does.
        If SearchCtrl(ParentsCtrl, FindCtrlName, FindCtrl) = True Then
            Return FindCtrl
        Else
            Return Nothing
        End If
    End Function

    '*************************************************************
    ' 親コントロールの下にある、名前が一致するコントロールを返す。
    '--------------------------------------------------------------
    Private Function SearchCtrl(ByVal ParentsCtrl As Control, ByVal FindCtrlName As String, ByRef FindCtrl As Control) As Boolean
        ' Each child is compared before its own children are searched, so a match deep inside an
        ' earlier child wins over a later sibling. FindCtrl is set only on success, and a True
        ' result tells the caller it holds the match.
        Dim CtlCount As Integer = ParentsCtrl.Controls.Count
        SearchCtrl = False
        Dim i As Integer
        Dim CrtWk As Control
        For i = 0 To CtlCount - 1
            CrtWk = ParentsCtrl.Controls(i)
            If FindCtrlName = CrtWk.Name Then
                SearchCtrl = True
                FindCtrl = CrtWk
                Exit For
            End If
            If CrtWk.Controls.Count > 0 Then
                If SearchCtrl(CrtWk, FindCtrlName, FindCtrl) = True Then
                    SearchCtrl = True
                    Exit For
                End If
            End If
        Next
    End Function

End Module
End Namespace
