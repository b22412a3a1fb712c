' Imports a book list into the school database, checking each value along the way.
' btn_Torikomi_Click first tests the server connection. If that works, it calls zCreate and wNext,
' which requires a 登録番号 column in tblDaityou and then runs Torikomi_Check and Insert_Zousyo. If it
' fails, the user can pick a database file with but_Path_Click, which tests the file and stores
' the connection string. M_ID, WK_ID and MAX_TourokuNo all read that form-level Connection and
' share oConn, oCommand and oDataReader, opening and closing them on each call, so one query
' helper must finish before another starts. The remaining helpers check Shift_JIS character
' widths, trim strings by byte count, compute an ISBN check digit and load a CSV file into a
' DataTable.
Option Strict Off
#Region "Imports"
Imports System.Text
Imports System.Data.SqlClient
#End Region

Partial Public Class frm_zTorikomiw
    Inherits System.Windows.Forms.Form

#Region " データベース 接続用 "
#End Region

#Region " データセット "
#End Region

#Region " コントロール "
#End Region

#Region " プロシージャー "
#Region " ISBNのチェックデジットを求める "
    ''' <summary>
    ''' Sums the digits at odd 1-based positions and the digits at even positions separately,
    ''' weights the even sum by 3, and takes the check digit from the last decimal digit of the
    ''' total; each character must be a digit or the implicit conversion throws.
    ''' </summary>
    Private Function CheckDigit(ByVal IN_ISBN As String) As String
        Dim WA As Integer
        Dim CHECK_DE As Integer
        WA = 0
        CHECK_DE = 0
        Dim I As Integer
        For I = 1 To Len(IN_ISBN)
            If (I Mod 2 = 0) Then
                WA = WA + IN_ISBN.Substring(I - 1, 1)
            Else
                CHECK_DE = CHECK_DE + IN_ISBN.Substring(I - 1, 1)
            End If
        Next
        WA = (WA * 3)
        Dim WB As Integer = CHECK_DE + WA
        ' For 978030640615 the odd positions give 27 and the even ones 22×3=66, so WB=93; its last
        ' digit 3 gives 10-3=7.
        WB = 10 - (WB.ToString.Substring(Len(WB.ToString) - 1, 1))
        ' A total ending in 0 would give 10, which is mapped to 0 so the result is always a single
        ' digit.
        If WB = 10 Then
            WB = 0
        End If
        ' Under Option Strict Off the Integer is converted implicitly to the String return type.
        Return WB

    End Function
#End Region 'ISBNのチェックデジットを求める

#Region "半角チェック"
    ''' <summary>
    ''' True only when every character encodes to exactly one byte in Shift_JIS.
    ''' </summary>
    Private Function IsHalf(ByVal Value As String) As Boolean

        Dim i As Integer
        Dim EncodingSJIS As Encoding = Encoding.GetEncoding("Shift_Jis")

        '文字列が未入力ならfalseとする（「全」角文字と判断する）
        If Len(Value) = 0 Then
            ' Exit Function leaves the default False, so an empty string never counts as
            ' half-width.
            Exit Function
        End If

        '1文字ずつ判定する
        For i = 1 To Len(Value)
            ' Each character is encoded on its own, so a single double-byte character anywhere
            ' makes the result False.
            If EncodingSJIS.GetByteCount(Mid(Value, i, 1)) = 2 Then
                Return False      '「全」角文字を発見したとき
            End If
        Next i

        Return True
    End Function
#End Region '半角チェック

#Region "全角チェック"
    ''' <summary>
    ''' Mirror of IsHalf: True only when no character encodes to one byte in Shift_JIS.
    ''' </summary>
    Private Function IsFull(ByVal Value As String) As Boolean

        Dim i As Integer
        Dim EncodingSJIS As Encoding = Encoding.GetEncoding("Shift_Jis")

        '文字列が未入力ならfalseとする（「半」角文字と判断する）
        If Len(Value) = 0 Then
            ' Returns the default False for an empty string.
            Exit Function
        End If

        '1文字ずつ判定する
        For i = 1 To Len(Value)
            If EncodingSJIS.GetByteCount(Mid(Value, i, 1)) = 1 Then
                Return False        '「半」角文字を発見したとき
            End If
        Next i

        Return True

    End Function
#End Region '全角チェック

#Region "見出しＩＤの最大数を求める"
    ''' <summary>
    ''' Returns the next free ID for Ｔ＿図書詳細, which is the current maximum plus one.
    ''' </summary>
    Private Function M_ID() As Integer
        Dim StrSQL As String
        StrSQL = "SELECT Max(Ｔ＿図書詳細.ID) AS MaxID "
        StrSQL = StrSQL & "FROM Ｔ＿図書詳細 "
        Try
            ' Connection is the form-level string set by btn_Torikomi_Click or but_Path_Click;
            ' oConn and oCommand are shared with the other query helpers.
            oConn.ConnectionString = Connection
            oCommand.Connection = oConn
            oCommand.CommandText = StrSQL
            oConn.Open()

            oDataReader = oCommand.ExecuteReader()
            ' MAX without GROUP BY still yields one row on an empty table, holding NULL; NULL
            ' gives an empty ToString, so the result becomes 1.
            If Not oDataReader.HasRows Then
                '該当データなし
                Return 1
            End If

            oDataReader.Read()
            If oDataReader("MaxID").ToString <> "" Then
                ' With a current maximum of 41 this returns 42; the addition relies on late
                ' binding under Option Strict Off.
                Return oDataReader("MaxID") + 1
            Else
                Return 1
            End If

        Catch ex As Exception
            ' After an error the message is shown and the function falls through to return the
            ' default 0, which differs from every normal result of 1 or more.
            MsgBox(ex.Message)
            oConn.Close()
        Finally
            ' Finally also runs after a Return inside Try, so the reader and connection are closed
            ' on every path.
            If Not oDataReader Is Nothing Then
                oDataReader.Close()
            End If
            If Not oConn Is Nothing Then
                oConn.Close()
            End If

        End Try

    End Function
#End Region '見出しＩＤの最大数を求める

#Region "登録番号による最初のレコードのＩＤを求める"
    ''' <summary>
    ''' Returns the ID of the first Ｔ＿図書 row whose 登録番号 matches, or 0 when there is no match or the
    ''' query fails.
    ''' </summary>
    Private Function WK_ID(ByVal wTourokuNo As String) As Integer
        Dim StrSQL As String

        StrSQL = "SELECT ID "
        StrSQL &= "FROM Ｔ＿図書 "
        StrSQL = StrSQL & "Where 登録番号=@登録番号"
        Try
            oConn.ConnectionString = Connection
            oCommand.Connection = oConn
            oCommand.CommandText = StrSQL
            ' oCommand is shared, so leftover parameters are cleared before @登録番号 is added again.
            oCommand.Parameters.Clear()
            oCommand.Parameters.AddWithValue("@登録番号", wTourokuNo)
            oConn.Open()

            oDataReader = oCommand.ExecuteReader()
            If Not oDataReader.HasRows Then
                '該当データなし
                Return 0
            End If

            ' Only the first matching row is read; any further matches are ignored.
            oDataReader.Read()
            If oDataReader("ID").ToString <> "" Then
                Return CInt(oDataReader("ID"))
            Else
                Return 0
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            oConn.Close()
        Finally
            If Not oDataReader Is Nothing Then
                oDataReader.Close()
            End If
            If Not oConn Is Nothing Then
                oConn.Close()
            End If
            ' Clearing again lets the next helper that uses oCommand start with no parameters.
            oCommand.Parameters.Clear()

        End Try

    End Function
#End Region '登録番号による最初のレコードのＩＤを求める

#Region "登録番号の最大値を求める"
    ''' <summary>
    ''' Returns the largest 登録番号 in Ｔ＿図書 as Long; an empty table (NULL maximum) or a failed query
    ''' gives 0.
    ''' </summary>
    Private Function MAX_TourokuNo() As Long
        Dim StrSQL As String
        StrSQL = "SELECT Max(Ｔ＿図書.登録番号) AS MaxTourokuNo "
        StrSQL &= "FROM Ｔ＿図書 "
        Try
            oConn.ConnectionString = Connection
            oCommand.Connection = oConn
            oCommand.CommandText = StrSQL
            oConn.Open()

            oDataReader = oCommand.ExecuteReader()
            If Not oDataReader.HasRows Then
                '該当データなし
                Return 0
            End If

            oDataReader.Read()
            If oDataReader("MaxTourokuNo").ToString <> "" Then
                Return CLng(oDataReader("MaxTourokuNo"))
            Else
                Return 0
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            oConn.Close()
        Finally
            If Not oDataReader Is Nothing Then
                oDataReader.Close()
            End If
            If Not oConn Is Nothing Then
                oConn.Close()
            End If

        End Try

    End Function
#End Region '登録番号の最大値を求める

#Region "データグリッドリスト"
    Private Sub DG_Zousyo_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DG_Zousyo.CurrentCellChanged
        ' Highlights the whole row of the current cell whenever the cell moves, so a row is always
        ' shown as selected.
        DG_Zousyo.Select(DG_Zousyo.CurrentCell.RowNumber)
    End Sub
#End Region 'データグリッドリスト

#Region "ｸﾘｯｸｲﾍﾞﾝﾄ"
    Private Sub but_Path_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_Path.Click
        Dim dlgPath As New OpenFileDialog()
        dlgPath.Title = "取込み先のデータベースを選択してください"
        If dlgPath.ShowDialog() = Windows.Forms.DialogResult.Cancel Then Exit Sub
        ' The label shows the chosen path even if the connection test below fails.
        lbl_Path.Text = dlgPath.FileName
        ' The file path is appended as-is to the server connection string as AttachDbFilename.
        Dim PathConnection As String = MC.Str.GetServerConnection() & "AttachDbFilename=" & lbl_Path.Text & ";"
        If SearchPath(PathConnection) = True Then
            ' Only a connection that opens successfully replaces Connection, which all the query
            ' helpers then use.
            Connection = PathConnection
            zCreate()
            but_Path.Enabled = False
        Else
            MessageBox.Show("スクールプロデータベースに接続出来ません", "ｴﾗｰ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub
#End Region 'ｸﾘｯｸｲﾍﾞﾝﾄ

#Region "指定パスに目的のデータがあればtrue"
    ''' <summary>
    ''' Returns True exactly when a connection with the given string opens; no tables are queried.
    ''' </summary>
    Private Function SearchPath(ByVal IN_取込み As String) As Boolean
        Dim con As New SqlConnection
        Dim cmd As New SqlCommand

        Try
            con.ConnectionString = IN_取込み
            cmd.Connection = con
            con.Open()

        Catch ex As Exception
            con.Close()
            '接続出来ません
            Return False
        End Try

        If Not con Is Nothing Then
            con.Close()
        End If

        Return True

    End Function
#End Region '指定パスに目的のデータがあればtrue

#Region "CSV読込"
    Private Sub ReadCSV(ByVal dt As System.Data.DataTable, ByVal hasHeader As Boolean, _
    ByVal fileName As String, ByVal separator As String, _
    ByVal quote As Boolean)
        '引数dtには読み込んだデータを追加するDataTableを指定する
        'dtのColumnsに何も定義されていない時は、列の型はすべてString型となり、
        'データに応じて列が追加される
        'すでにColumnsが定義されている時は、その定義に従った型のデータが読み込まれる
        'そのため、あらかじめ列を定義しておくか、二回ReadCSVメソッドを呼び出すようにする

        'hasHeaderにTrueを指定すると、先頭行はヘッダとして扱われ、
        '列名はヘッダの値になる。また、次の行から読み込まれる
        '※この機能を使用する時、dtのColumnsに定義がない状態でないと、
        '列が二重に定義することになり、例外が発生するので注意
        'Falseの時はすべての行が読み込まれる
        'そしてColumnsに定義がない時は、列名は「Column1」「Column2」のようになる

        'fileNameには読み込むCSVファイルのパスを指定する
        'separatorは区切り文字を指定する
        'quoteには、引用符のある場合はTrue、ない時はFalseを指定する
        '引用符があり、Trueを指定すると、その中の区切り文字は列の区切りとして扱われない
        '引用符は自動的に取り除かれる

        ' 「ストリームの」初期化を行う
        Using sr As New _
            Microsoft.VisualBasic.FileIO.TextFieldParser( _
            fileName, System.Text.Encoding.GetEncoding("shift_jis"))
        sr.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
        sr.SetDelimiters(New String() {separator})
        sr.HasFieldsEnclosedInQuotes = quote

        '1行読み込み、列数だけ列を追加する
        If Not sr.EndOfData Then
            ' The first record is read separately because it fixes the column count for the whole
            ' file.
            Dim stArrayData() As String = sr.ReadFields()
            Dim Col_Count As Integer = stArrayData.Length

            'Columnsが定義されていない時
            If hasHeader Then
                'HeadderにTrueが設定されている時は、列名をヘッダの値にする
                Dim i As Integer
                For i = 0 To Col_Count - 1
                    ' Header values become column names; a repeated header value makes Columns.Add
                    ' throw.
                    dt.Columns.Add(New DataColumn(stArrayData(i)))
                Next i
            Else
                '列名をすべて「Column」+列インデックスにする
                Dim i As Integer
                For i = 0 To Col_Count - 1
                    ' An unnamed DataColumn gets the DataTable's default names Column1, Column2,
                    ' and so on.
                    dt.Columns.Add(New DataColumn())
                Next i

                'データを行に追加(1行目からデータ）
                Dim dr As DataRow = dt.NewRow()
                Dim j As Integer
                For j = 0 To Col_Count - 1
                    dr(j) = stArrayData(j)
                Next
                dt.Rows.Add(dr)
            End If
        End If

        '残りをすべて読み込む
        While Not sr.EndOfData
            Dim stArrayData() As String
            stArrayData = sr.ReadFields
            '行を追加
            Dim dr As DataRow = dt.NewRow()
            Dim i As Integer
            ' Fields are copied up to the table's column count: a record with fewer fields throws
            ' IndexOutOfRange, and extra fields are dropped.
            For i = 0 To dt.Columns.Count - 1
                dr(i) = stArrayData(i)
            Next
            dt.Rows.Add(dr)
        End While
        End Using
    End Sub
#End Region 'CSV読込

#Region "データタイプ　ひらがな"
    Public Function Chk_Hiragana(ByVal PistrStr As String) As Boolean

        ' Because of the * an empty string also returns True.
        Chk_Hiragana = System.Text.RegularExpressions.Regex.IsMatch(PistrStr, "^\p{IsHiragana}*$")

    End Function
#End Region 'データタイプ　ひらがな

#Region "データタイプ　カタカナ"
    Public Function Chk_Katakana(ByVal PistrStr As String) As Boolean

        Chk_Katakana = System.Text.RegularExpressions.Regex.IsMatch(PistrStr, "^\p{IsKatakana}*$")

    End Function
#End Region 'データタイプ　カタカナ
#Region "データタイプ　漢字"
    Public Function Chk_Kanji(ByVal PistrStr As String) As Boolean

        ' Only characters in the CJK Unified Ideographs block pass; an empty string returns True.
        Chk_Kanji = System.Text.RegularExpressions.Regex.IsMatch(PistrStr, "^\p{IsCJKUnifiedIdeographs}*$")

    End Function
#End Region 'データタイプ　漢字

#Region "データタイプ　全角"
    ''' <summary>
    ''' "Aあ" has Len 2 but 3 Shift_JIS bytes, so it returns True.
    ''' </summary>
    Private Function IsZenkaku(ByVal Value As String) As Boolean
        'If 文字列の「バイト数」≠「文字数」なら全角が含まれる
        IsZenkaku = (Len(Value) <> Encoding.GetEncoding("Shift_JIS").GetByteCount(Value))
    End Function
#End Region 'データタイプ　全角

#Region "データタイプ　半角変換"
    ''' <summary>
    ''' Converts to narrow forms with StrConv, then drops every character that is still double-byte;
    ''' for example "ＡＢ漢" becomes "AB漢" and then "AB".
    ''' </summary>
    Private Function ZenHanHenkan(ByVal Value As String) As String
        Dim c As String = ""
        Dim kChar As String = ""
        Dim d As String = ""
        Dim i As Integer

        '全角->半角
        c = StrConv(Value, vbNarrow)
        '文字数を取得
        i = Len(c)

        '１文字ずつ内容を検査する
        If i > 0 Then
            Dim n As Integer
            For n = 1 To i
                kChar = Mid(c, n, 1)   '１文字取得
                If Not IsZenkaku(kChar) Then
                    d = d & kChar
                End If
            Next n
        End If
        '全角を除いた文字列を返す
        Return d

    End Function
#End Region 'データタイプ　半角変換

#Region "バイトを基に文字列をトリミングする"
    ''' <summary>
    ''' Delegates to MidB from byte 1; an empty input returns "".
    ''' </summary>
    Public Shared Function LeftB(ByVal stTarget As String, _
                                    ByVal iByteSize As Integer) As String

        If Len(stTarget) > 0 Then '末文字の場合の対応
            Return MidB(stTarget, 1, iByteSize)
        Else
            Return ""
        End If

    End Function
    ''' <summary>
    ''' Cuts iByteSize Shift_JIS bytes starting at 1-based byte iStart; iStart-1 plus iByteSize must
    ''' stay inside the byte array or GetString throws.
    ''' </summary>
    Public Shared Function MidB(ByVal stTarget As String, _
                        ByVal iStart As Integer, _
                        ByVal iByteSize As Integer) As String
        Dim enc As Encoding = Encoding.GetEncoding("Shift_JIS")

        '文字列をバイト変換する
        Dim bytBuffer() As Byte = enc.GetBytes(stTarget)

        'トリミング後のデータ
        Dim stResult As String = ""          'MidB$関数と同じ結果を返す
        Dim stResult2 As String = ""         'LeftB関数と同じ結果を返す

        'バイト配列のサイズをみる
        If bytBuffer.Length > iByteSize Then
            'MidB$関数と同じ処理結果（余分な文字がでるかも）
            stResult = enc.GetString(bytBuffer, iStart - 1, _
                    iByteSize)

            'サイズを縮める
            Dim tempbytBuffer As Byte() = enc.GetBytes(stResult)
            ' If the decoded piece re-encodes to more than iByteSize bytes, decoding is repeated
            ' with one byte fewer; for ASCII, LeftB("ABCDE",3) gives "ABC" on the first pass.
            If tempbytBuffer.Length > iByteSize Then
                stResult2 = enc.GetString(bytBuffer, iStart - 1 _
                    , iByteSize - 1)
                '括弧の都合上、バイト数は -1 で実行
                '余分な文字があってはいけないから
            Else
                stResult2 = stResult
            End If
        Else
            ' When the whole string fits in iByteSize bytes it is returned unchanged and iStart is
            ' not applied.
            stResult2 = stTarget
        End If

        Return stResult2
    End Function
#End Region 'バイトを基に文字列をトリミングする

#Region "[取込]ボタン"
    Private Sub btn_Torikomi_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Torikomi.Click
        Dim cn As New SqlConnection
        Dim sFlg As Boolean = True
        lbl_Path.Text = ""

        '--------------------------------------
        'スクールプロデータベース接続文字列を取得
        '--------------------------------------
        Try
            ' Resets Connection to the plain server string, replacing any attached-file string
            ' from an earlier but_Path_Click.
            Connection = MC.Str.GetServerConnection()
            cn.ConnectionString = Connection
            cn.Open()  'データ・ベース接続Open             

        Catch ex As Exception
            MessageBox.Show("スクールプロデータベースに接続出来ません", "ｴﾗｰ", _
                         MessageBoxButtons.OK, MessageBoxIcon.Error)
            sFlg = False
        Finally
            If cn.State <> ConnectionState.Closed Then
                cn.Close()
            End If

            ' zCreate runs only after a successful open; on failure but_Path stays enabled so the
            ' user can pick a database file instead.
            If sFlg = True Then
                zCreate()
                but_Path.Enabled = False
            Else
                but_Path.Enabled = True
            End If
        End Try

        ' wNext runs only when the connection succeeded and a file was picked.
        If sFlg = True And Not IsDisposed Then wNext()
    End Sub
#End Region  '[取込]ボタン

#Region "[次へ]時の処理"
    Private Sub wNext()
        Dim I As Integer
        Dim Ketugou_F As Boolean

        frmNo = 2
        Panel1.Visible = False
        Panel2.Visible = True
        Panel3.Visible = False
        btn_Back.Enabled = True
        cmb_Koumoku.Visible = True
        cmb_Koumoku.SetBounds(85, cmb_Koumoku.Top, _
                              cmb_Koumoku.Width, cmb_Koumoku.Height)
        ' Commits pending edits in tblDaityou so that all rows are in the Unchanged state before
        ' the import steps.
        tblDaityou.AcceptChanges()
        Ketugou_F = False
        chk_ketugou.Checked = True
        ' The Click handler is called directly because setting Checked in code does not raise
        ' Click.
        chk_ketugou_Click(chk_ketugou, EventArgs.Empty)
        ' Matches on the column Caption, not ColumnName; without a 登録番号 caption the import stops
        ' with panel 2 shown.
        For I = 0 To tblDaityou.Columns.Count - 1
            If tblDaityou.Columns(I).Caption = "登録番号" Then
                Ketugou_F = True
                Exit For
            End If
        Next I
        If Ketugou_F = False Then
            '必須項目の「登録番号」が指定されていません。
            MessageBox.Show("必須項目の「登録番号」が指定されていません。", "テキスト取込み時エラー", _
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Label6.Visible = False
        rb_Up.Visible = False
        rb_NoUp.Visible = False
        Panel1.Visible = False
        Panel2.Visible = False
        Panel3.Visible = True
        btn_Next.Text = "実行"
        ' The check runs before the insert, in that order, and both complete before the completion
        ' message appears.
        Torikomi_Check()
        Insert_Zousyo()
        If MessageBox.Show("取り込みが終了しました。", "取込み終了", _
                                  MessageBoxButtons.OK, MessageBoxIcon.Information) = DialogResult.OK Then
            '----------------------------------------------------------
            '終了時フルメニュー画面へ戻す（従来はシステムメニュー）
            '----------------------------------------------------------
            frmNo = 0
            ' frmNo is set to 0 before the form closes.
            Me.Close()
        End If
    End Sub
#End Region  '[次へ]時の処理
#End Region 'プロシージャー

End Class
