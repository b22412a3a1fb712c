' Checks every row of the imported table tblDaityou before the import runs, writes the problems it
' finds to text files on the desktop, and sets up the wizard controls for the next step.
' Torikomi_Check first matches column captions to the form's col_ index fields. It then walks the
' rows, checking each column that is present for Shift_JIS byte length, half-width text, numbers,
' dates and True/False flags, and passes registration numbers to ZousyoJyuufuku to find
' duplicates. Fatal messages block the import by hiding Next and Back; duplicate messages only
' reveal an update choice. The last four table columns serve as per-row marker cells filled in by
' the checks.
Imports System.Windows.Forms
Imports System.IO

Partial Public Class frm_zTorikomiw
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns nothing; results reach the user only through txt_Log, lbl_Torikomi, the wizard
    ''' buttons and two desktop files. It opens the shared oConn at the start and closes it again
    ''' before writing those files.
    ''' </summary>
    Private Sub Torikomi_Check()
        '取り込んだデータの内容をチェックする

        Dim l As Double

        ' i is the 1-based row number printed in messages, so table row 0 is reported as "1行目". jj
        ' indexes columns during the caption scan. ill adds up the ZousyoJyuufuku results and is
        ' shown at the end as the count of registration numbers that already exist.
        Dim i, ill, jj As Integer               '行数
        ' ErrMsg gathers one row's fatal messages and ErrMsg2 that row's duplicate message. At the
        ' end of each row both get a header and are moved into ErrMsg4 and ErrMsg3, which hold the
        ' text later written to SP_ERR_1.txt and SP_REPETITION.txt.
        Dim ErrMsg, ErrMsg2, ErrMsg3, ErrMsg4 As String    '出力するエラーメッセージ
        Dim retp As Integer         '資料番号の重複チェック
        ' kariKazu is a working copy of the current cell with its double quotes removed. Every
        ' check measures this copy, so the cell itself keeps its quotes unless a step writes back
        ' to it.
        Dim kariKazu As String = ""
        ' In Shift_JIS a full-width character takes two bytes and an ASCII or half-width katakana
        ' character takes one. A 510-byte limit is therefore 255 full-width or 510 half-width
        ' characters, which is how the messages state each limit.
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_Jis")    '文字数を数える

        '行数カウント
        ErrMsg = ""                 '	エラーメッセージの初期化
        ErrMsg2 = ""                '	エラーメッセージの初期化
        ErrMsg3 = ""
        ErrMsg4 = ""
        i = 1                       '	行数
        jj = 0
        ill = 0
        ' sr and sr2 are only assigned when the two output files are written after the loop.
        Dim sr As System.IO.StreamWriter      'StreamWriter 変数を宣言
        Dim sr2 As System.IO.StreamWriter      'StreamWriter 変数を宣言

        ' The loop ends at Count - 2, so the last column is never matched by caption; the last
        ' four columns are written below as marker cells. A caption that matches nothing leaves
        ' its col_ field at whatever value it held before this call, and each check block below
        ' runs only when its field is zero or more.
        For jj = 0 To (tblDaityou.Columns.Count - 2)   'カラム回数回繰り返し


            ' Captions are compared exactly. If two columns have the same caption, the later one
            ' wins. Some fields differ from their caption: "出版年" fills col_版年, "大きさ" fills col_判型
            ' and "受入価格" fills col_価格.
            If tblDaityou.Columns(jj).Caption = "ISBN" Then
                col_ISBN = jj

            ElseIf tblDaityou.Columns(jj).Caption = "登録番号" Then
                col_登録番号 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "受入日" Then
                col_受入日 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "資料名" Then
                col_書名 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "資料名カナ" Then
                col_書名かな = jj

            ElseIf tblDaityou.Columns(jj).Caption = "副書名" Then
                col_副書名 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "副書名カナ" Then
                col_副書名かな = jj

            ElseIf tblDaityou.Columns(jj).Caption = "叢書名等" Then
                col_叢書名等 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "叢書名等カナ" Then
                col_叢書名等かな = jj

            ElseIf tblDaityou.Columns(jj).Caption = "著者名" Then
                col_著者名 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "著者名カナ" Then
                col_著者名かな = jj

            ElseIf tblDaityou.Columns(jj).Caption = "媒体種別" Then
                col_媒体種別 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "分類記号" Then
                col_分類記号 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "図書記号" Then
                col_図書記号 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "巻冊記号" Then
                col_巻冊記号 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "出版社" Then
                col_出版社 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "出版年" Then
                col_版年 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "頁数" Then
                col_頁数 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "大きさ" Then
                col_判型 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "本体価格" Then
                col_本体価格 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "TRCMARCNO" Then
                col_TRCMARCNO = jj

            ElseIf tblDaityou.Columns(jj).Caption = "内容紹介" Then
                col_内容紹介 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "件名" Then
                col_件名 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "財源" Then
                col_財源 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "受入先" Then
                col_受入先 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "受入価格" Then
                col_価格 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "保管場所" Then
                col_保管場所 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "別置記号" Then
                col_別置記号 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "備考" Then
                col_備考 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "付記事項" Then
                col_付記事項 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "注記" Then
                col_注記 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "除籍本" Then
                col_除籍フラグ = jj

            ElseIf tblDaityou.Columns(jj).Caption = "除籍日" Then
                col_除籍年月日 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "除籍番号" Then
                col_除籍番号 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "除籍理由" Then
                col_除籍理由 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "不明本" Then
                col_不明図書フラグ = jj

            ElseIf tblDaityou.Columns(jj).Caption = "不明日" Then
                col_不明日 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "不明理由" Then
                col_不明理由 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "未点検回数" Then
                col_不明図書回数 = jj

            ElseIf tblDaityou.Columns(jj).Caption = "持ち出し禁止" Then
                col_帯出禁止フラグ = jj

            ElseIf tblDaityou.Columns(jj).Caption = "バーコード印刷済" Then
                col_バーコード印刷済フラグ = jj

            ElseIf tblDaityou.Columns(jj).Caption = "背ラベル印刷済" Then
                col_背ラベル印刷済フラグ = jj

            ElseIf tblDaityou.Columns(jj).Caption = "任意項目" Then
                col_任意項目 = jj

            End If
        Next

        ' oConn and oCommand are form-level fields. The connection opened here stays open for the
        ' whole row loop and is closed either after the Try block or in the Catch.
        oConn.ConnectionString = Connection ' データベース接続文字列
        oCommand.Connection = oConn           ' データベース接続
        oConn.Open()                          ' データベース接続オープン

        ' Next stays disabled during the check and is re-enabled only in the branch where no fatal
        ' error was found. The wait cursor set here is reset on the last line.
        btn_Next.Enabled = False
        txt_Log.Text = ""
        txt_Log.Text = txt_Log.Text & "取込みﾃｷｽﾄをチェック中です・・・" & vbCr
        Me.Cursor = Cursors.WaitCursor
        Try

            Dim a As Integer

            ' Each pass checks one row. Fatal messages for the row build up in ErrMsg, and the row
            ' is reported once, after all of its columns are checked.
            For a = 0 To tblDaityou.Rows.Count - 1                                  '取込みﾃｷｽﾄ行数回繰り返し

                If col_ISBN >= 0 Then
                    If tblDaityou.Rows(a).Item(col_ISBN) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_ISBN)                             'ISBN

                        ' Hyphens and quotes are removed before measuring, so only the digits
                        ' count. An ISBN written with four hyphens around 13 digits measures 13
                        ' bytes and passes; 14 digits would fail.
                        kariKazu = kariKazu.Replace("-", "")                                '文字数を数える際に"-"を省く
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 13 Then
                            ErrMsg = ErrMsg + "・「ISBN」で入力可能な文字数は、半角で13文字以内です。" & vbCrLf
                        End If
                        ' kariKazu can be empty here only if the cell held nothing but hyphens and
                        ' quotes; in that case neither the half-width test nor the marker cells
                        ' are touched.
                        If kariKazu <> "" Then  '半角文字のみ
                            If IsHalf(kariKazu) = False Then
                                ErrMsg = ErrMsg + "・「ISBN」に全角文字が入力されています。" & vbCrLf
                            Else
                                ' A half-width ISBN sets marker cells Count-1 and Count-3 to "0".
                                ' The title block below writes the same two cells again, so their
                                ' final values come from the title check.
                                tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 1) = "0"                 'ISBN重複チェック
                                tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 3) = "0"
                            End If
                        End If
                    Else
                        ' A blank ISBN cell, or a table with no ISBN column, still gets "0" in
                        ' Count-1 and an empty Count-3.
                        tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 1) = "0"                 'ISBN重複チェック
                        tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 3) = ""
                    End If
                Else
                    tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 1) = "0"                 'ISBN重複チェック
                    tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 3) = ""
                End If

                '「資料番号」－重複チェック
                If col_登録番号 >= 0 Then
                    ' Count-2 and Count-4 are the registration-number marker cells. They are
                    ' written only when the number passes every check before the lookup. When the
                    ' table has no registration column, only Count-2 is set to "0".
                    If tblDaityou.Rows(a).Item(col_登録番号) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_登録番号)                             '登録番号
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        ' Takes the quote-stripped copy as a number. It labels this row's
                        ' messages; text that is no number is reported below.
                        l = Val(kariKazu)

                        ' "0000012345" is 10 half-width bytes and passes; one more digit fails.
                        If encoding.GetByteCount(kariKazu) > 10 Then
                            ErrMsg = ErrMsg + "・「登録番号」で入力可能な文字数は、半角で10文字以内です。" & vbCrLf
                        End If
                        If kariKazu <> "" Then  '半角文字のみ
                            If IsHalf(kariKazu) = False Then
                                ErrMsg = ErrMsg + "・「登録番号」に全角文字が入力されています。" & vbCrLf
                            End If
                        End If
                        ' ZousyoStart and ZousyoEnd act as the allowed range for the number's
                        ' character count. For a range of 6 to 8, for example, "12345" fails and
                        ' "1234567" passes.
                        If Len(kariKazu) < ZousyoStart Or ZousyoEnd < Len(kariKazu) Then
                            ErrMsg = ErrMsg + "・登録番号の入力値が違います。"
                        End If
                        ' Text IsNumeric cannot read as a number, such as "A123", adds a fatal
                        ' message.
                        If IsNumeric(kariKazu) = False Then
                            ErrMsg = ErrMsg + "・「登録番号」で不正な文字が入力されています。" & vbCrLf
                        End If
                        ' ErrMsg is cleared only at the end of each row, so this test means no
                        ' fatal message has been added for the row so far, ISBN messages included.
                        ' A row with a bad ISBN therefore skips the range check and the duplicate
                        ' lookup for its registration number.
                        If Len(ErrMsg) = 0 Then                 '他に致命的なデータミスがない場合
                            ' The number must lie between ZousyoNoStart and ZousyoNoEnd, both ends
                            ' included. A value outside adds a fatal message, and no duplicate
                            ' lookup is made.
                            If kariKazu < ZousyoNoStart Or kariKazu > ZousyoNoEnd Then
                                ErrMsg = ErrMsg + "・「登録番号」が範囲外です。" & vbCrLf
                            Else
                                ' Three results of ZousyoJyuufuku are handled. A result of 1 adds
                                ' a duplicate message and sets Count-2 to "1". A result of 2
                                ' closes the connection and the form. Any other value sets Count-2
                                ' to "0". Count-4 gets "0" in every case.
                                retp = ZousyoJyuufuku(kariKazu)                 '登録番号重複チェック
                                If retp = 1 Then
                                    ErrMsg2 = ErrMsg2 + "・「登録番号」が重複しています。" & vbCrLf
                                End If
                                ' ill adds the raw result: it grows by 1 for each duplicate and by
                                ' 2 when the result is 2. The total is printed in the log as the
                                ' number of duplicated records.
                                ill = ill + retp
                                If retp = 2 Then
                                    ' Me.Close does not leave this method; the loop continues with
                                    ' the next row.
                                    oConn.Close()
                                    Me.Close()
                                End If
                                If retp = 1 Then
                                    tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 2) = "1"                 '資料番号重複チェック
                                    tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 4) = "0"
                                Else
                                    tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 2) = "0"
                                    tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 4) = "0"
                                End If
                            End If
                        End If
                    End If
                Else
                    tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 2) = "0"
                End If


                '「受入日」
                If col_受入日 >= 0 Then
                    ' A date longer than 10 bytes or holding full-width characters is fatal. Text
                    ' that IsDate cannot read is not reported; the cell is blanked instead, so a
                    ' value such as "abc" is imported as an empty date.
                    If tblDaityou.Rows(a).Item(col_受入日) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_受入日)                             '受入日
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く

                        If encoding.GetByteCount(kariKazu) > 10 Then
                            ErrMsg = ErrMsg + "・「受入日」で入力可能な文字数は、半角で10文字以内です。"
                        End If
                        If IsHalf(kariKazu) = False Then
                            ErrMsg = ErrMsg + "・「受入日」に全角文字が入力されています。"
                        End If
                        If IsDate(kariKazu) = False Then
                            tblDaityou.Rows(a).Item(col_受入日) = ""
                        End If
                    End If
                End If

                '「書名」
                If col_書名 >= 0 Then
                    ' The title may be up to 510 bytes. An accepted title rewrites the ISBN marker
                    ' cells to "0" and "0", and an empty or missing title sets "0" and "". These
                    ' values override whatever the ISBN block stored for the row.
                    If tblDaityou.Rows(a).Item(col_書名) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_書名)                              '資料名
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        ' A title over the limit adds a message and leaves the marker cells as the
                        ' ISBN block set them.
                        If encoding.GetByteCount(kariKazu) > 510 Then
                            ErrMsg = ErrMsg + "・「資料名」で入力可能な文字数は、全角で255文字以内です。" & vbCrLf
                        Else
                            tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 1) = "0"                 'ISBN重複チェック
                            tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 3) = "0"
                        End If
                    Else
                        tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 1) = "0"                 'ISBN重複チェック――資料名なし
                        tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 3) = ""
                    End If
                Else
                    tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 1) = "0"                 'ISBN重複チェック――資料名なし
                    tblDaityou.Rows(a).Item(tblDaityou.Columns.Count - 3) = ""
                End If

                                '「書名かな」
                If col_書名かな >= 0 Then
                    If tblDaityou.Rows(a).Item(col_書名かな) <> "" Then

                        ' The result of halfkana is written back into the cell before measuring.
                        ' Both the stored reading and the checked copy are the converted text, and
                        ' the 255-byte limit equals 255 half-width katakana.
                        tblDaityou.Rows(a).Item(col_書名かな) = halfkana(tblDaityou.Rows(a).Item(col_書名かな))  '半角

                        kariKazu = tblDaityou.Rows(a).Item(col_書名かな)                           '資料名かな
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 255 Then
                            ErrMsg = ErrMsg + "・「資料名カナ」で入力可能な文字数は、半角ｶﾀｶﾅで255文字以内です。" & vbCrLf
                        End If
                        ' The half-width test runs on the converted text, so any character
                        ' halfkana leaves as full-width still adds a message.
                        If kariKazu <> "" Then  '半角文字のみ
                            If IsHalf(kariKazu) = False Then
                                ErrMsg = ErrMsg + "・「資料名カナ」に全角文字が入力されています。" & vbCrLf
                            End If
                        End If
                    End If
                End If
                '「副書名」
                If col_副書名 >= 0 Then
                    If tblDaityou.Rows(a).Item(col_副書名) <> "" Then
                        ' Free-text fields such as this one are checked only for length;
                        ' full-width text is allowed.
                        kariKazu = tblDaityou.Rows(a).Item(col_副書名)                              '副資料名
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 510 Then
                            ErrMsg = ErrMsg + "・「副資料名」で入力可能な文字数は、全角で255文字以内です。" & vbCrLf
                        End If
                    End If
                End If

                                '「副書名かな」
                If col_副書名かな >= 0 Then
                    If tblDaityou.Rows(a).Item(col_副書名かな) <> "" Then
                        ' Same conversion and checks as the title reading: halfkana result stored
                        ' back, a 255-byte limit, then the half-width test.
                        tblDaityou.Rows(a).Item(col_副書名かな) = halfkana(tblDaityou.Rows(a).Item(col_副書名かな))  '半角
                        kariKazu = tblDaityou.Rows(a).Item(col_副書名かな)                           '副資料名かな
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 255 Then
                            ErrMsg = ErrMsg + "・「副資料名カナ」で入力可能な文字数は、半角ｶﾀｶﾅで255文字以内です。" & vbCrLf
                        End If
                        If kariKazu <> "" Then  '半角文字のみ
                            If IsHalf(kariKazu) = False Then
                                ErrMsg = ErrMsg + "・「副資料名カナ」に全角文字が入力されています。" & vbCrLf
                            End If
                        End If
                    End If
                End If
                                '「叢書名等」
                If col_叢書名等 >= 0 Then
                    ' Up to 510 bytes, i.e. 255 full-width characters; no other test.
                    If tblDaityou.Rows(a).Item(col_叢書名等) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_叢書名等)                              '叢書名等
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 510 Then
                            ErrMsg = ErrMsg + "・「叢書名」で入力可能な文字数は、全角で255文字以内です。" & vbCrLf
                        End If
                    End If
                End If
                '「叢書名かな」
                If col_叢書名等かな >= 0 Then
                    If tblDaityou.Rows(a).Item(col_叢書名等かな) <> "" Then
                        ' Converted with halfkana and stored before the 255-byte and half-width
                        ' tests, as for the other readings.
                        tblDaityou.Rows(a).Item(col_叢書名等かな) = halfkana(tblDaityou.Rows(a).Item(col_叢書名等かな))  '半角
                        kariKazu = tblDaityou.Rows(a).Item(col_叢書名等かな)                           '叢書名かな
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 255 Then
                            ErrMsg = ErrMsg + "・「叢書名カナ」で入力可能な文字数は、半角ｶﾀｶﾅで255文字以内です。" & vbCrLf
                        End If
                        If kariKazu <> "" Then  '半角文字のみ
                            If IsHalf(kariKazu) = False Then
                                ErrMsg = ErrMsg + "・「叢書名カナ」に全角文字が入力されています。" & vbCrLf
                            End If
                        End If
                    End If
                End If
                '「著者名」
                If col_著者名 >= 0 Then
                    ' The author name is checked only against 510 bytes.
                    If tblDaityou.Rows(a).Item(col_著者名) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_著者名)                              '著者名
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 510 Then
                            ErrMsg = ErrMsg + "・「著者名」で入力可能な文字数は、全角で255文字以内です。" & vbCrLf
                        End If
                    End If
                End If

                                '「著者名かな」
                If col_著者名かな >= 0 Then
                    If tblDaityou.Rows(a).Item(col_著者名かな) <> "" Then
                        ' The author reading gets the same halfkana write-back, 255-byte limit and
                        ' half-width test.
                        tblDaityou.Rows(a).Item(col_著者名かな) = halfkana(tblDaityou.Rows(a).Item(col_著者名かな))  '半角
                        kariKazu = tblDaityou.Rows(a).Item(col_著者名かな)                           '著者名かな
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 255 Then
                            ErrMsg = ErrMsg + "・「著者名カナ」で入力可能な文字数は、半角ｶﾀｶﾅで255文字以内です。" & vbCrLf
                        End If
                        If kariKazu <> "" Then  '半角文字のみ
                            If IsHalf(kariKazu) = False Then
                                ErrMsg = ErrMsg + "・「著者名カナ」に全角文字が入力されています。" & vbCrLf
                            End If
                        End If
                    End If
                End If

                                '「媒体種別」
                If col_媒体種別 >= 0 Then
                    ' The media type is checked only for length; any text up to 510 bytes is
                    ' accepted.
                    If tblDaityou.Rows(a).Item(col_媒体種別) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_媒体種別)                              '媒体種別
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 510 Then
                            ErrMsg = ErrMsg + "・「媒体種別」で入力可能な文字数は、全角で255文字以内です。" & vbCrLf
                        End If
                    End If
                End If

                                '「分類記号」
                If col_分類記号 >= 0 Then
                    If tblDaityou.Rows(a).Item(col_分類記号) <> "" Then
                        ' The cell is converted with halfkana and stored. kariKazu is then
                        ' converted again from the stored value, so the 10-byte limit and
                        ' half-width test see the converted text.
                        tblDaityou.Rows(a).Item(col_分類記号) = halfkana(tblDaityou.Rows(a).Item(col_分類記号))  '半角

                        kariKazu = halfkana(tblDaityou.Rows(a).Item(col_分類記号))                         '請求記号
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 10 Then
                            ErrMsg = ErrMsg + "・「分類記号」で入力可能な文字数は、半角で10文字以内です。" & vbCrLf
                        End If
                        If kariKazu <> "" Then  '半角文字のみ
                            If IsHalf(kariKazu) = False Then
                                ErrMsg = ErrMsg + "・「分類記号」に全角文字が入力されています。" & vbCrLf
                            End If
                        End If

                    End If
                End If
                                '「図書記号」
                If col_図書記号 >= 0 Then
                    ' Book and volume marks are only length-checked at 10 bytes. Full-width
                    ' characters count two bytes each, so five full-width characters already reach
                    ' the limit.
                    If tblDaityou.Rows(a).Item(col_図書記号) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_図書記号)                         '請求記号
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        tblDaityou.Rows(a).Item(col_図書記号) = tblDaityou.Rows(a).Item(col_図書記号)       '一旦入れなおす
                        If encoding.GetByteCount(kariKazu) > 10 Then
                            ErrMsg = ErrMsg + "・「図書記号」で入力可能な文字数は、半角で10文字以内です。" & vbCrLf
                        End If
                    End If
                End If
                                '「巻冊記号」
                If col_巻冊記号 >= 0 Then
                    If tblDaityou.Rows(a).Item(col_巻冊記号) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_巻冊記号)                         '請求記号
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        tblDaityou.Rows(a).Item(col_巻冊記号) = tblDaityou.Rows(a).Item(col_巻冊記号)       '一旦入れなおす
                        If encoding.GetByteCount(kariKazu) > 10 Then
                            ErrMsg = ErrMsg + "・「巻冊記号」で入力可能な文字数は、半角10文字以内です。" & vbCrLf
                        End If
                    End If
                End If
                '「出版者」
                If col_出版社 >= 0 Then
                    ' 80 bytes, which is 40 full-width characters.
                    If tblDaityou.Rows(a).Item(col_出版社) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_出版社)                         '出版者
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 80 Then
                            ErrMsg = ErrMsg + "・「出版社」で入力可能な文字数は、全角で40文字以内です。" & vbCrLf
                        End If
                    End If
                End If
                '「出版年」
                If col_版年 >= 0 Then
                    ' Only the length (4 bytes) and the half-width test apply; whether the text is
                    ' numeric is not tested.
                    If tblDaityou.Rows(a).Item(col_版年) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_版年)                         '出版年
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 4 Then
                            ErrMsg = ErrMsg + "・「出版年」で入力可能な文字数は、半角4文字以内です。" & vbCrLf
                        End If
                        If IsHalf(kariKazu) = False Then
                            ErrMsg = ErrMsg + "・「出版年」に全角文字が入力されています。" & vbCrLf
                        End If
                    End If
                End If
                                '「頁数」
                If col_頁数 >= 0 Then
                    ' Page count and size accept any text up to 50 bytes.
                    If tblDaityou.Rows(a).Item(col_頁数) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_頁数)                         '頁数
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 50 Then
                            ErrMsg = ErrMsg + "・「頁数」で入力可能な文字数は、半角50文字以内です。" & vbCrLf
                        End If
                    End If
                End If
                '「大きさ」
                If col_判型 >= 0 Then
                    If tblDaityou.Rows(a).Item(col_判型) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_判型)                         '大きさ
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 50 Then
                            ErrMsg = ErrMsg + "・「大きさ」で入力可能な文字数は、半角50文字以内です。" & vbCrLf
                        End If
                    End If
                End If
                '「本体価格」
                If col_本体価格 >= 0 Then
                    If tblDaityou.Rows(a).Item(col_本体価格) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_本体価格)                         '本体価格
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        ' Int converts the text to a number and drops the fraction, so "1980.5"
                        ' becomes "1980". The 7-byte limit therefore applies to the integer digits
                        ' only. Text that is not a number is reported as a row error.
                        If IsNumeric(kariKazu) = False Then
                            ErrMsg = ErrMsg + "・「本体価格」で不正な文字が入力されています。" & vbCrLf
                        Else
                            kariKazu = Int(kariKazu)                                                      '&などが入っていたらとる
                        End If
                        ' Measured after Int: "1234567.9" becomes "1234567" and passes, while
                        ' "12345678" fails. The largest accepted whole value is 9999999.
                        If encoding.GetByteCount(kariKazu) > 7 Then
                            ErrMsg = ErrMsg + "・「本体価格」で入力可能な文字数は、半角7文字以内です。" & vbCrLf
                        End If
                        ' When IsNumeric failed, kariKazu still holds the original text, so
                        ' full-width input also adds this message.
                        If IsHalf(kariKazu) = False Then
                            ErrMsg = ErrMsg + "・「本体価格」に全角文字が入力されています。" & vbCrLf
                        End If
                    End If
                End If

                '「TRCMARCNO」
                If col_TRCMARCNO >= 0 Then
                    ' The MARC number must be half-width and no longer than 255 bytes.
                    If tblDaityou.Rows(a).Item(col_TRCMARCNO) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_TRCMARCNO)
                        kariKazu = kariKazu.Replace("""", "")                '文字数を数える際に"を省く

                        If encoding.GetByteCount(kariKazu) > 255 Then
                            ErrMsg = ErrMsg + "・「MARC_NO」で入力可能な文字数は、半角255文字以内です。" & vbCrLf
                        End If

                        If kariKazu <> "" Then  '半角文字のみ
                            If IsHalf(kariKazu) = False Then
                                ErrMsg = ErrMsg + "・「MARC_NO」に全角文字が入力されています。" & vbCrLf
                            End If
                        End If
                    End If
                End If

                '「内容紹介」
                If col_内容紹介 >= 0 Then
                    ' Up to 1000 bytes, i.e. 500 full-width characters.
                    If tblDaityou.Rows(a).Item(col_内容紹介) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_内容紹介)                              '内容紹介
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 1000 Then
                            ErrMsg = ErrMsg + "・「内容紹介」で入力可能な文字数は、全角500文字以内です。" & vbCrLf
                        End If
                    End If
                End If

                '「件名」
                If col_件名 >= 0 Then
                    ' The subject field shares the 1000-byte limit with the content summary.
                    If tblDaityou.Rows(a).Item(col_件名) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_件名)                              '件名
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 1000 Then
                            ErrMsg = ErrMsg + "・「件名」で入力可能な文字数は、全角500文字以内です。" & vbCrLf
                        End If
                    End If
                End If

                                '「財源」
                If col_財源 >= 0 Then
                    ' 40 bytes: 20 full-width or 40 half-width characters.
                    If tblDaityou.Rows(a).Item(col_財源) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_財源)                             '財源
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 40 Then
                            ErrMsg = ErrMsg + "・「受入財源」で入力可能な文字数は、全角で20文字(半角40文字)以内です。" & vbCrLf
                        End If
                    End If
                End If
                                '「受入先」
                If col_受入先 >= 0 Then
                    ' 60 bytes, i.e. 30 full-width characters.
                    If tblDaityou.Rows(a).Item(col_受入先) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_受入先)                           '購入先名
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 60 Then
                            ErrMsg = ErrMsg + "・「受入先」で入力可能な文字数は、全角で30文字以内です。" & vbCrLf
                        End If
                    End If
                End If
                '「受入価格」
                If col_価格 >= 0 Then
                    If tblDaityou.Rows(a).Item(col_価格) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_価格)                         '価格
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        ' Same conversion as the body price. Fractions are dropped and non-numeric
                        ' text is reported as a row error.
                        If IsNumeric(kariKazu) = False Then
                            ErrMsg = ErrMsg + "・「受入価格」で不正な文字が入力されています。" & vbCrLf
                        Else
                            kariKazu = Int(kariKazu)                                                      '&などが入っていたらとる
                        End If
                        ' Same 7-byte rule as the body price, measured on the whole-number text.
                        If encoding.GetByteCount(kariKazu) > 7 Then
                            ErrMsg = ErrMsg + "・「受入価格」で入力可能な文字数は、半角7文字以内です。" & vbCrLf
                        End If
                        If IsHalf(kariKazu) = False Then
                            ErrMsg = ErrMsg + "・「受入価格」に全角文字が入力されています。" & vbCrLf
                        End If
                    End If
                End If

                                '「保管場所」
                If col_保管場所 >= 0 Then
                    ' 40 bytes, as for the funding source.
                    If tblDaityou.Rows(a).Item(col_保管場所) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_保管場所)                          '所蔵場所
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 40 Then
                            ErrMsg = ErrMsg + "・「保管場所」で入力可能な文字数は、全角で20文字(半角40文字)以内です。" & vbCrLf
                        End If
                    End If
                End If

                                '「別置記号」
                If col_別置記号 >= 0 Then
                    ' 6 bytes: three full-width or six half-width characters.
                    If tblDaityou.Rows(a).Item(col_別置記号) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_別置記号)                          '別置記号
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 6 Then
                            ErrMsg = ErrMsg + "・「別置記号」で入力可能な文字数は、半角6文字以内です。" & vbCrLf
                        End If
                    End If
                End If

                                '「備考」
                If col_備考 >= 0 Then
                    ' 100 bytes, i.e. 50 full-width characters.
                    If tblDaityou.Rows(a).Item(col_備考) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_備考)                           '備考
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 100 Then
                            ErrMsg = ErrMsg + "・「備考」で入力可能な文字数は、全角で50文字以内です。" & vbCrLf
                        End If
                    End If
                End If
                                '「付記事項」
                If col_付記事項 >= 0 Then
                    ' 510 bytes, i.e. 255 full-width characters.
                    If tblDaityou.Rows(a).Item(col_付記事項) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_付記事項)                           '付記事項
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 510 Then
                            ErrMsg = ErrMsg + "・「付記事項」で入力可能な文字数は、全角で255文字以内です。" & vbCrLf
                        End If
                    End If
                End If

                                '「注記」
                If col_注記 >= 0 Then
                    ' The note field shares the 510-byte limit.
                    If tblDaityou.Rows(a).Item(col_注記) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_注記)                           '注記
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If encoding.GetByteCount(kariKazu) > 510 Then
                            ErrMsg = ErrMsg + "・「注記」で入力可能な文字数は、全角で255文字以内です。" & vbCrLf
                        End If
                    End If
                End If
                '「除籍本」
                If col_除籍フラグ >= 0 Then
                    ' Flag columns accept exactly four spellings: "True", "False", "TRUE" and
                    ' "FALSE". Values such as "true", "1" or "yes" add a fatal message, and an
                    ' empty cell is not checked.
                    If tblDaityou.Rows(a).Item(col_除籍フラグ) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_除籍フラグ)                          '除籍本
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If kariKazu <> "True" And kariKazu <> "False" And kariKazu <> "TRUE" And kariKazu <> "FALSE" Then
                            ErrMsg = ErrMsg + "・「除籍本」で不正な文字が入力されています。「True」、「False」で入力してください。" & vbCrLf
                        End If
                    End If
                End If
                                '「除籍日」
                If col_除籍年月日 >= 0 Then
                    ' Same rules as the received date: over 10 bytes or full-width text is fatal,
                    ' and text IsDate cannot read is blanked without a message.
                    If tblDaityou.Rows(a).Item(col_除籍年月日) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_除籍年月日)
                        kariKazu = kariKazu.Replace("""", "")
                        If encoding.GetByteCount(kariKazu) > 10 Then
                            ErrMsg = ErrMsg + "・「除籍日」で入力可能な文字数は、半角10文字以内です。" & vbCrLf
                        End If
                        If kariKazu <> "" Then  '半角文字のみ
                            If IsHalf(kariKazu) = False Then
                                ErrMsg = ErrMsg + "・「除籍日」に全角文字が入力されています。" & vbCrLf
                            End If
                        End If
                        ' The cell is blanked here, but kariKazu is not, so the messages above
                        ' still describe the original text.
                        If IsDate(kariKazu) = False Then
                            tblDaityou.Rows(a).Item(col_除籍年月日) = ""
                        End If
                    End If
                End If
                                '「除籍番号」
                If col_除籍番号 >= 0 Then
                    ' The withdrawal number may be up to 8 half-width bytes.
                    If tblDaityou.Rows(a).Item(col_除籍番号) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_除籍番号)
                        kariKazu = kariKazu.Replace("""", "")
                        If encoding.GetByteCount(kariKazu) > 8 Then
                            ErrMsg = ErrMsg + "・「除籍番号」で入力可能な文字数は、半角8文字以内です。" & vbCrLf
                        End If
                        If kariKazu <> "" Then  '半角文字のみ
                            If IsHalf(kariKazu) = False Then
                                ErrMsg = ErrMsg + "・「除籍番号」に全角文字が入力されています。" & vbCrLf
                            End If
                        End If
                    End If
                End If
                                '「不明本」
                If col_不明図書フラグ >= 0 Then
                    ' Same four accepted spellings as the withdrawal flag.
                    If tblDaityou.Rows(a).Item(col_不明図書フラグ) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_不明図書フラグ)
                        kariKazu = kariKazu.Replace("""", "")
                        If kariKazu <> "True" And kariKazu <> "False" And kariKazu <> "TRUE" And kariKazu <> "FALSE" Then
                            ErrMsg = ErrMsg + "・「不明本」で不正な文字が入力されています。「True」、「False」で入力してください。" & vbCrLf
                        End If
                    End If
                End If

                                '「不明日」
                If col_不明日 >= 0 Then
                    ' Same date rules again: 10 bytes, half-width only, and unreadable dates are
                    ' blanked without a message.
                    If tblDaityou.Rows(a).Item(col_不明日) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_不明日)
                        kariKazu = kariKazu.Replace("""", "")
                        If encoding.GetByteCount(kariKazu) > 10 Then
                            ErrMsg = ErrMsg + "・「不明日」で入力可能な文字数は、半角10文字以内です。" & vbCrLf
                        End If
                        If kariKazu <> "" Then  '半角文字のみ
                            If IsHalf(kariKazu) = False Then
                                ErrMsg = ErrMsg + "・「不明日」に全角文字が入力されています。" & vbCrLf
                            End If
                        End If
                        If IsDate(kariKazu) = False Then
                            tblDaityou.Rows(a).Item(col_不明日) = ""
                        End If
                    End If
                End If
                '「帯出禁止」
                If col_帯出禁止フラグ >= 0 Then
                    ' Same four accepted spellings as the other flags.
                    If tblDaityou.Rows(a).Item(col_帯出禁止フラグ) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_帯出禁止フラグ)                          '持ち出し禁止
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If kariKazu <> "True" And kariKazu <> "False" And kariKazu <> "TRUE" And kariKazu <> "FALSE" Then
                            ErrMsg = ErrMsg + "・「持ち出し禁止」で不正な文字が入力されています。「True」、「False」で入力してください。" & vbCrLf
                        End If
                    End If
                End If
                '「バーコード印刷済フラグ」
                If col_バーコード印刷済フラグ >= 0 Then
                    ' Same four accepted spellings as the other flags.
                    If tblDaityou.Rows(a).Item(col_バーコード印刷済フラグ) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_バーコード印刷済フラグ)                          'バーコード印刷済
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If kariKazu <> "True" And kariKazu <> "False" And kariKazu <> "TRUE" And kariKazu <> "FALSE" Then
                            ErrMsg = ErrMsg + "・「バーコード印刷済」で不正な文字が入力されています。「True」、「False」で入力してください。" & vbCrLf
                        End If
                    End If
                End If
                                '「背ラベル印刷済」
                If col_背ラベル印刷済フラグ >= 0 Then
                    ' Same four accepted spellings as the other flags.
                    If tblDaityou.Rows(a).Item(col_背ラベル印刷済フラグ) <> "" Then
                        kariKazu = tblDaityou.Rows(a).Item(col_背ラベル印刷済フラグ)                          '背ラベル印刷済
                        kariKazu = kariKazu.Replace("""", "")                                '文字数を数える際に"を省く
                        If kariKazu <> "True" And kariKazu <> "False" And kariKazu <> "TRUE" And kariKazu <> "FALSE" Then
                            ErrMsg = ErrMsg + "・「背ラベル印刷済」で不正な文字が入力されています。「True」、「False」で入力してください。" & vbCrLf
                        End If
                    End If
                End If

                ' The row header is the registration value l, four spaces and the row number. A
                ' number "00123" on the fifth row gives "123    5行目"; a row without a registration
                ' number shows 0.
                If Len(ErrMsg) > 0 Then
                    ErrMsg = l & "    " & i & "行目" & vbCrLf & ErrMsg
                    ' Each row's block is followed by a blank line, and ErrMsg is cleared so the
                    ' next row's test at the range check starts empty.
                    ErrMsg4 = ErrMsg4 & ErrMsg & vbCrLf & vbCrLf
                    ErrMsg = ""
                End If
                ' Duplicate messages go into their own text, so a duplicate by itself never counts
                ' as a fatal error.
                If Len(ErrMsg2) > 0 Then
                    ErrMsg2 = l & "    " & i & "行目" & vbCrLf & ErrMsg2
                    ErrMsg3 = ErrMsg3 & ErrMsg2 & vbCrLf & vbCrLf
                    ErrMsg2 = ""
                End If
                ' l is reset so the next row's header does not show this row's number.
                l = 0
                i = i + 1                           '	行数 + 1
            Next
        Catch ex As Exception
            ' Any exception during the loop shows a general message, closes the connection, sets
            ' frmNo to 0 and closes the form. The code after End Try still runs.
            MessageBox.Show("取込みﾃｷｽﾄをチェックできませんでした。", "ｴﾗｰ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            oConn.Close()
            frmNo = 0
            Me.Close()
        End Try
        If oConn Is Nothing = False Then
            oConn.Close()
        End If
        oConn.Close()
        ' Fatal messages are written to SP_ERR_1.txt on the user's desktop in the system default
        ' encoding. Because append is False, any earlier file is replaced.
        If Len(ErrMsg4) > 0 Then                                   'エラーログの保存
            Dim strSaveFileName As String   '保存のtextファイル名
            Dim saveEncoding As System.Text.Encoding    '保存の文字コード
            strSaveFileName = System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & "\SP_ERR_1.txt"
            saveEncoding = System.Text.Encoding.Default
            sr = New System.IO.StreamWriter(strSaveFileName, False, saveEncoding)
            sr.Write(ErrMsg4)
            sr.Close()
        End If

        ' Written the same way whenever any row had a duplicate, even when fatal errors were found
        ' as well.
        If Len(ErrMsg3) > 0 Then                                   '資料番号が重複していた場合の出力
            Dim strSaveFileName As String   '保存のtextファイル名
            Dim saveEncoding As System.Text.Encoding    '保存の文字コード
            strSaveFileName = System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) & "\SP_REPETITION.txt"
            saveEncoding = System.Text.Encoding.Default
            sr2 = New System.IO.StreamWriter(strSaveFileName, False, saveEncoding)
            sr2.Write(ErrMsg3)
            sr2.Close()
        End If

        ' Any fatal message hides both Next and Back, and the label tells the user to cancel and
        ' check the data.
        If Len(ErrMsg4) > 0 Then
            lbl_Torikomi.Text = "致命的なﾃﾞｰﾀｴﾗｰが存在するため、実行できません。[ｷｬﾝｾﾙ]して内容を確認してください。" & vbCrLf
            txt_Log.Text = txt_Log.Text & "ｴﾗｰﾛｸﾞの出力が完了しました。" & vbCr & vbCrLf & vbCrLf & "ﾌｧｲﾙ名：SP_ERR_1.txtです。" & vbCrLf & vbCrLf & "致命的なｴﾗｰが存在します。ﾃﾞｰﾀを確認し、再度実行して下さい。"
            btn_Next.Visible = False
            btn_Back.Visible = False
        Else
            lbl_Torikomi.Text = "[実行]ﾎﾞﾀﾝをｸﾘｯｸすると、取込みﾃｽﾄを行ったﾃﾞｰﾀの取込みを開始します。"
            txt_Log.Text = txt_Log.Text & "ｴﾗｰは確認されませんでした。" & vbCr & vbCrLf & vbCrLf & "[実行]ﾎﾞﾀﾝをｸﾘｯｸすると取込みを開始します。" & vbCrLf
            ' Duplicates alone do not block the run. The log shows ill as the count and names the
            ' duplicate file, and Label6, rb_Up and rb_NoUp are shown so the user can pick an
            ' option before running.
            If ill > 0 Then
                txt_Log.Text = txt_Log.Text & vbCrLf & vbCrLf & "[ " & ill & " ]件の登録番号のﾃﾞｰﾀが既存のﾃﾞｰﾀと重複しています。" & vbCrLf & vbCrLf & "ﾌｧｲﾙ名：SP_REPETITION.txtです。"
                Label6.Visible = True
                rb_Up.Visible = True
                rb_NoUp.Visible = True

            End If
            ' Next is shown and enabled only on this branch, which the user then uses to start the
            ' actual import.
            btn_Next.Visible = True
            btn_Next.Enabled = True                 'ボタンを押せるようにする
        End If

        Me.Cursor = Cursors.Default        'カーソルを通常に戻す
    End Sub

End Class
