' Imports the rows of the form's tblDaityou table into the Ｔ＿図書 and Ｔ＿図書詳細 tables over one SQL
' Server connection. For each row, Insert_Zousyo builds matching column lists, value lists and SET
' lists for both tables. It passes each cell through SqlParam, which adds it as a numbered
' parameter on one shared command. The row's trailing control columns and the rb_Up/rb_NoUp choice
' then decide which INSERT or UPDATE statements run. New record pairs get IDs counted up in memory
' from M_ID(). A failing row is shown in a message box and the loop moves on.
Imports Microsoft.Office.Interop

Partial Public Class frm_zTorikomiw
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Imports every row of tblDaityou and returns nothing; errors are shown in message boxes, not
    ''' passed to the caller. It reads form state: rb_Up, rb_NoUp, tblDaityou, Connection and the
    ''' col_ indexes. A col_ index below zero means that source column is absent. Most fields then
    ''' drop out of both the insert and the update, but a few flags still get 0. Statements run one
    ''' at a time with no transaction, so a stop part-way leaves the earlier rows written.
    ''' </summary>
    Private Sub Insert_Zousyo()
        Dim i As Integer = 0
        '登録
        Dim ins_SQL1 As String
        ' The fragments come in two families. ins_SQL1, wk_SQL1 and up_SQL1 hold the column list,
        ' value list and SET list for Ｔ＿図書. ins_SQL2, wk_SQL2 and upd_SQL hold the same three for
        ' Ｔ＿図書詳細. Every append adds a trailing comma, which is cut once the row is complete. Names
        ' and values must be appended in the same step, because the INSERT pairs them by position.
        Dim ins_SQL2 As String
        Dim wk_SQL1 As String
        Dim wk_SQL2 As String
        Dim up_SQL1 As String
        Dim upd_SQL As String
        ' Set_Insert and Set_Insert1 receive the finished INSERT text for Ｔ＿図書 and Ｔ＿図書詳細.
        ' Set_Update1 and Set_Update2 receive the UPDATE text for the same two tables.
        Dim Set_Insert As String
        Dim Set_Insert1 As String
        Dim Set_Update1 As String
        Dim Set_Update2 As String
        ' The loop resets all of these again at the start of each row, so these starting values
        ' matter only until the first row begins.
        Set_Insert = ""
        Set_Insert1 = ""
        ins_SQL1 = ""
        wk_SQL1 = ""
        ins_SQL2 = ""
        wk_SQL2 = ""
        up_SQL1 = ""
        upd_SQL = ""
        Set_Update1 = ""
        Set_Update2 = ""
        ' One command object is reused for every statement. Within a row only its CommandText
        ' changes, and the parameters added while the row's lists were built stay attached to
        ' every statement the row runs.
        Dim sqlcn As New SqlClient.SqlConnection
        Dim sqlql As New SqlClient.SqlCommand
        ' Toroku_No stays "" for a row whose 登録番号 cell is empty or whose 登録番号 column is absent.
        ' The existing-record path then looks up and matches on "".
        Dim Toroku_No As String = ""
        ' Max_ID is read once from M_ID() before the loop. After that it only advances in memory,
        ' after each row of the new-record branch and in the row Catch.
        Dim Max_ID As Integer = 0
        ' w_Id takes the ID returned by WK_ID on the existing-record path. There it is both the
        ' new ID written into the two tables and the WHERE key for Ｔ＿図書詳細.
        Dim w_Id As Integer = 0
        ' Seikyu_No builds the call number in this order: media code, 分類記号, 図書記号, 巻冊記号. Parts are
        ' joined by single spaces, and empty parts are skipped.
        Dim Seikyu_No As String = ""
        ' WK_SYUBETU holds the 媒体種別 cell split on ":". Element 0 is the code and element 1 is the
        ' name.
        Dim WK_SYUBETU() As String
        Dim i_CD As String
        Dim i_mei As String

        ''((( 2016/11/17 追加 START )))
        Max_ID = M_ID()
        ''((( 2016/11/17 追加  END  )))
        Try
            ' One connection serves every statement for all rows. It is closed after the loop.
            sqlcn.ConnectionString = Connection
            sqlql.Connection = sqlcn
            ' If Open throws, the outer Catch shows the error, no row is processed, and the cursor
            ' is still reset at the end.
            sqlcn.Open()

            ' The cursor is restored at the end on every path out of both Try blocks.
            Me.Cursor = Cursors.WaitCursor

            ' Rows are handled strictly in order, and the IDs depend on that order. Max_ID goes up
            ' by one for every row whose last column is "0", whichever statements ran, and for
            ' every failing row. Example: M_ID() returns 100. Row 0 is a new pair and gets ID 100.
            ' Row 1 is an existing-record row and moves the counter to 102. Row 2, a new pair,
            ' then gets 102, and 101 is never written. With zero rows the loop body never runs,
            ' and the connection is just opened and closed.
            For i = 0 To tblDaityou.Rows.Count - 1
                Set_Insert = ""
                Set_Insert1 = ""
                ins_SQL1 = ""
                wk_SQL1 = ""
                ins_SQL2 = ""
                wk_SQL2 = ""
                up_SQL1 = ""
                upd_SQL = ""
                Set_Update1 = ""
                Set_Update2 = ""
                Toroku_No = ""
                ' SqlParam names each parameter from the current Count. Clearing here restarts the
                ' row at @p0 and drops the previous row's values. Without it, every statement
                ' would also carry all earlier rows' parameters.
                sqlql.Parameters.Clear()
                ' Everything from here to the end of the row is inside this Try. A bad cell or a
                ' rejected statement therefore only ends this row's processing.
                Try
                    '((( ISBN ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_ISBN >= 0 Then
                        If tblDaityou.Rows(i)(col_ISBN) <> "" Then
                            '(((( 2017/06/23 START ))))
                            i_CD = CStr(tblDaityou.Rows(i)(col_ISBN))
                            i_mei = CStr(tblDaityou.Rows(i)(col_ISBN))

                            ' Hyphens are removed before the length test, so "4-12-345678-9"
                            ' counts as 10 characters, not 13.
                            i_CD = i_CD.Replace("-", "")

                            ' A 10-digit value is an ISBN-10. Its last character is dropped from
                            ' both copies, "978" is put in front, and the result of CheckDigit for
                            ' those 12 digits is appended. Dropping the last character also
                            ' removes an X check character, which CDbl below could not convert.
                            ' Example: "4-12-345678-9" gives i_mei "412345678" and the stored
                            ' value "978412345678" followed by CheckDigit("978412345678").
                            If Len(i_CD) = 10 Then
                                i_mei = Microsoft.VisualBasic.Left(i_mei, (Microsoft.VisualBasic.Len(i_mei) - 1))
                                i_mei = i_mei.Replace("-", "")
                                i_CD = Microsoft.VisualBasic.Left(i_CD, (Microsoft.VisualBasic.Len(i_CD) - 1))
                                i_CD = "978" & i_mei & CheckDigit("978" & i_CD)
                                ' Formatting here and removing the hyphens below sends the value
                                ' through CDbl. A non-numeric string throws at this point, and the
                                ' row is reported by the Catch.
                                i_CD = Format(CDbl(i_CD), "###-#-######-##-#")

                            ElseIf Len(i_CD) = 9 Then
                                ' A 9-digit value is handled like an ISBN-10 that already lacks
                                ' its last character. Nothing is dropped, "978" goes in front, and
                                ' the CheckDigit result for those 12 digits is appended.
                                i_mei = i_mei.Replace("-", "")
                                i_CD = "978" & i_mei & CheckDigit("978" & i_CD)
                                i_CD = Format(CDbl(i_CD), "###-#-######-##-#")

                            ElseIf Len(i_CD) = 12 Then
                                ' A 12-digit value only passes through CDbl and Format, so no
                                ' check digit is appended here. A non-numeric value throws into
                                ' the row Catch, and a leading zero is lost in the CDbl
                                ' conversion.
                                i_CD = Format(CDbl(i_CD), "###-#-######-##-#")

                            ElseIf Len(i_CD) = 13 Then
                                ' Thirteen digits are well within the range a Double holds
                                ' exactly, so the round trip leaves the digits unchanged apart
                                ' from a leading zero. Its effect is to reject non-numeric input.
                                i_CD = Format(CDbl(i_CD), "###-#-######-##-#")
                            End If

                            ' Formatted values come back to bare digits here, so the stored ISBN
                            ' carries no hyphens. Lengths other than 9, 10, 12 and 13, for example
                            ' 11, skip every branch above and are stored as entered, minus
                            ' hyphens.
                            i_CD = i_CD.Replace("-", "")
                            ' ISBN belongs to the Ｔ＿図書詳細 family only. It never reaches the Ｔ＿図書
                            ' statements.
                            ins_SQL2 = ins_SQL2 + "ISBN" + ","
                            wk_SQL2 = wk_SQL2 + SqlParam(sqlql, i_CD) + ","
                            ' The SET list calls SqlParam again, so the same ISBN is held twice
                            ' under two parameter names. The insert text and the update text each
                            ' refer only to their own names.
                            upd_SQL = upd_SQL + "ISBN=" + SqlParam(sqlql, i_CD) + ","
                        End If
                    End If

                    '"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_登録番号 >= 0 Then
                        If tblDaityou.Rows(i)(col_登録番号) <> "" Then
                            ' 登録番号 is only inserted, never updated. Toroku_No keeps it for the
                            ' WK_ID lookup and for the WHERE clause of the Ｔ＿図書 update.
                            ins_SQL1 = ins_SQL1 + "登録番号" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_登録番号)) + ","
                            Toroku_No = tblDaityou.Rows(i)(col_登録番号)
                        End If
                    End If
                    '((( 受入日 ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_受入日 >= 0 Then
                        ' An empty 受入日 cell writes NULL to both the insert and the update, so
                        ' updating a record from an empty cell clears its stored date.
                        If tblDaityou.Rows(i)(col_受入日) <> "" Then
                            ins_SQL1 = ins_SQL1 + "受入日" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_受入日)) + ","
                            up_SQL1 = up_SQL1 + "受入日=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_受入日)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "受入日" + ","
                            wk_SQL1 = wk_SQL1 + "NULL" + ","
                            up_SQL1 = up_SQL1 + "受入日=Null,"
                        End If
                    End If
                    '((( 書名 ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_書名 >= 0 Then
                        ' Most fields from here on follow one pattern. A non-empty cell becomes a
                        ' parameter in all three lists, and an empty cell writes a literal '' or
                        ' NULL, which on update overwrites the stored value. A column whose index
                        ' is below zero leaves the field out, so on update the stored value is
                        ' kept.
                        If tblDaityou.Rows(i)(col_書名) <> "" Then
                            ins_SQL2 = ins_SQL2 + "書名" + ","
                            wk_SQL2 = wk_SQL2 + SqlParam(sqlql, tblDaityou.Rows(i)(col_書名)) + ","
                            upd_SQL = upd_SQL + "書名=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_書名)) + ","
                        Else
                            ins_SQL2 = ins_SQL2 + "書名" + ","
                            ' The two single quotes join into the SQL literal '', an empty string,
                            ' written directly into the value list with no parameter.
                            wk_SQL2 = wk_SQL2 + "'" + "'" + ","
                            upd_SQL = upd_SQL + "書名='',"
                        End If
                    End If
                    '((( 書名かな ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_書名かな >= 0 Then
                        If tblDaityou.Rows(i)(col_書名かな) <> "" Then
                            ins_SQL2 = ins_SQL2 + "書名かな" + ","
                            wk_SQL2 = wk_SQL2 + SqlParam(sqlql, tblDaityou.Rows(i)(col_書名かな)) + ","
                            upd_SQL = upd_SQL + "書名かな=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_書名かな)) + ","
                        Else
                            ins_SQL2 = ins_SQL2 + "書名かな" + ","
                            wk_SQL2 = wk_SQL2 + "'" + "'" + ","
                            upd_SQL = upd_SQL + "書名かな='',"
                        End If
                    End If
                    '((( 副書名 ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_副書名 >= 0 Then
                        If tblDaityou.Rows(i)(col_副書名) <> "" Then
                            ins_SQL2 = ins_SQL2 + "副書名" + ","
                            wk_SQL2 = wk_SQL2 + SqlParam(sqlql, tblDaityou.Rows(i)(col_副書名)) + ","
                            upd_SQL = upd_SQL + "副書名=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_副書名)) + ","
                        Else
                            ins_SQL2 = ins_SQL2 + "副書名" + ","
                            wk_SQL2 = wk_SQL2 + "'" + "'" + ","
                            upd_SQL = upd_SQL + "副書名='',"
                        End If
                    End If
                    '((( 副書名かな ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_副書名かな >= 0 Then
                        If tblDaityou.Rows(i)(col_副書名かな) <> "" Then
                            ins_SQL2 = ins_SQL2 + "副書名かな" + ","
                            wk_SQL2 = wk_SQL2 + SqlParam(sqlql, tblDaityou.Rows(i)(col_副書名かな)) + ","
                            upd_SQL = upd_SQL + "副書名かな=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_副書名かな)) + ","
                        Else
                            ins_SQL2 = ins_SQL2 + "副書名かな" + ","
                            wk_SQL2 = wk_SQL2 + "'" + "'" + ","
                            upd_SQL = upd_SQL + "副書名かな='',"
                        End If
                    End If

                    If col_叢書名等 >= 0 Then
                        If tblDaityou.Rows(i)(col_叢書名等) <> "" Then
                            ins_SQL2 = ins_SQL2 + "叢書名等" + ","
                            wk_SQL2 = wk_SQL2 + SqlParam(sqlql, tblDaityou.Rows(i)(col_叢書名等)) + ","
                            upd_SQL = upd_SQL + "叢書名等=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_叢書名等)) + ","
                        Else
                            ins_SQL2 = ins_SQL2 + "叢書名等" + ","
                            wk_SQL2 = wk_SQL2 + "'" + "'" + ","
                            upd_SQL = upd_SQL + "叢書名等='',"
                        End If
                    End If
                    '((( 叢書名等かな ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_叢書名等かな >= 0 Then
                        If tblDaityou.Rows(i)(col_叢書名等かな) <> "" Then
                            ins_SQL2 = ins_SQL2 + "叢書名等かな" + ","
                            wk_SQL2 = wk_SQL2 + SqlParam(sqlql, tblDaityou.Rows(i)(col_叢書名等かな)) + ","
                            upd_SQL = upd_SQL + "叢書名等かな=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_叢書名等かな)) + ","
                        Else
                            ins_SQL2 = ins_SQL2 + "叢書名等かな" + ","
                            wk_SQL2 = wk_SQL2 + "'" + "'" + ","
                            upd_SQL = upd_SQL + "叢書名等かな='',"
                        End If
                    End If
                    '((( 著者名 ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_著者名 >= 0 Then
                        If tblDaityou.Rows(i)(col_著者名) <> "" Then
                            ins_SQL2 = ins_SQL2 + "著者名" + ","
                            wk_SQL2 = wk_SQL2 + SqlParam(sqlql, tblDaityou.Rows(i)(col_著者名)) + ","
                            upd_SQL = upd_SQL + "著者名=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_著者名)) + ","
                        Else
                            ins_SQL2 = ins_SQL2 + "著者名" + ","
                            wk_SQL2 = wk_SQL2 + "'" + "'" + ","
                            upd_SQL = upd_SQL + "著者名='',"
                        End If
                    End If
                    '((( 著者名かな ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_著者名かな >= 0 Then
                        If tblDaityou.Rows(i)(col_著者名かな) <> "" Then
                            ins_SQL2 = ins_SQL2 + "著者名かな" + ","
                            wk_SQL2 = wk_SQL2 + SqlParam(sqlql, tblDaityou.Rows(i)(col_著者名かな)) + ","
                            upd_SQL = upd_SQL + "著者名かな=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_著者名かな)) + ","
                        Else
                            ins_SQL2 = ins_SQL2 + "著者名かな" + ","
                            wk_SQL2 = wk_SQL2 + "'" + "'" + ","
                            upd_SQL = upd_SQL + "著者名かな='',"
                        End If
                    End If
                    '((( 媒体種別 ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_媒体種別 >= 0 Then
                        If tblDaityou.Rows(i)(col_媒体種別) <> "" Then
                            ' Split takes the code before the first colon and the name after it.
                            ' Example: "A:Book" gives 媒体種別CD "A" and 媒体種別 "Book". A value with no
                            ' colon gives a one-element array, so WK_SYUBETU(1) throws and the row
                            ' Catch reports the row. Text after a second colon is dropped.
                            WK_SYUBETU = Split(tblDaityou.Rows(i)(col_媒体種別), ":")
                            ins_SQL1 = ins_SQL1 + "媒体種別CD" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, WK_SYUBETU(0)) + ","
                            up_SQL1 = up_SQL1 + "媒体種別CD=" + SqlParam(sqlql, WK_SYUBETU(0)) + ","
                            ins_SQL1 = ins_SQL1 + "媒体種別" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, WK_SYUBETU(1)) + ","
                            up_SQL1 = up_SQL1 + "媒体種別=" + SqlParam(sqlql, WK_SYUBETU(1)) + ","
                            ' Both branches assign the same value: the media code always starts a
                            ' fresh call number and replaces whatever Seikyu_No held.
                            If Not Seikyu_No = "" Then
                                Seikyu_No = WK_SYUBETU(0)
                            Else
                                Seikyu_No = WK_SYUBETU(0)
                            End If
                        Else
                            ' An empty media cell leaves Seikyu_No empty, so the call number then
                            ' starts with the classification.
                            ins_SQL1 = ins_SQL1 + "媒体種別CD" + ","
                            ' An empty media cell writes '' to both the code and the name, in the
                            ' insert and in the update alike.
                            wk_SQL1 = wk_SQL1 + "''" + ","
                            up_SQL1 = up_SQL1 + "媒体種別CD=''" + ","
                            ins_SQL1 = ins_SQL1 + "媒体種別" + ","
                            wk_SQL1 = wk_SQL1 + "''" + ","
                            up_SQL1 = up_SQL1 + "媒体種別=''" + ","
                        End If
                    End If
                    '((( 分類記号 ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_分類記号 >= 0 Then
                        ' The trimmed length decides which branch runs. A cell holding only spaces
                        ' takes the outer Else and writes 分類記号 '' and 分類 NULL, and it adds nothing
                        ' to the call number.
                        If Len(Trim(tblDaityou.Rows(i)(col_分類記号))) > 0 Then
                            If tblDaityou.Rows(i)(col_分類記号) <> "" Then
                                ins_SQL1 = ins_SQL1 + "分類記号" + ","
                                wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_分類記号)) + ","
                                up_SQL1 = up_SQL1 + "分類記号=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_分類記号)) + ","
                                ins_SQL1 = ins_SQL1 + "分類" + ","
                                ' 分類 is the first character of the untrimmed cell. Example:
                                ' "913.6" gives 分類 "9". A cell that starts with a space passes the
                                ' trim test but would give a space here.
                                wk_SQL1 = wk_SQL1 + SqlParam(sqlql, CStr(tblDaityou.Rows(i)(col_分類記号)).Substring(0, 1)) + ","
                                up_SQL1 = up_SQL1 + "分類=" + SqlParam(sqlql, CStr(tblDaityou.Rows(i)(col_分類記号)).Substring(0, 1)) + ","
                                If Not Seikyu_No = "" Then
                                    ' Parts are joined with a single space. Example: media code
                                    ' "A" followed by 分類記号 "913.6" gives "A 913.6".
                                    Seikyu_No = Seikyu_No + " " & tblDaityou.Rows(i)(col_分類記号)
                                Else
                                    Seikyu_No = tblDaityou.Rows(i)(col_分類記号)
                                End If
                            Else
                                ins_SQL1 = ins_SQL1 + "分類記号" + ","
                                wk_SQL1 = wk_SQL1 + "''" + ","
                                up_SQL1 = up_SQL1 + "分類記号=''" + ","
                                ins_SQL1 = ins_SQL1 + "分類" + ","
                                wk_SQL1 = wk_SQL1 + "Null" + ","
                                up_SQL1 = up_SQL1 + "分類=Null" + ","
                            End If
                        Else
                            ins_SQL1 = ins_SQL1 + "分類記号" + ","
                            wk_SQL1 = wk_SQL1 + "''" + ","
                            up_SQL1 = up_SQL1 + "分類記号=''" + ","
                            ins_SQL1 = ins_SQL1 + "分類" + ","
                            wk_SQL1 = wk_SQL1 + "Null" + ","
                            up_SQL1 = up_SQL1 + "分類=Null" + ","
                        End If
                    End If
                    '((( 図書記号 ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_図書記号 >= 0 Then
                        ' An empty 図書記号 writes '' to the table and adds nothing to the call
                        ' number. The next part then follows the previous one after a single
                        ' space.
                        If tblDaityou.Rows(i)(col_図書記号) <> "" Then
                            ins_SQL1 = ins_SQL1 + "図書記号" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_図書記号)) + ","
                            up_SQL1 = up_SQL1 + "図書記号=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_図書記号)) + ","
                            If Not Seikyu_No = "" Then
                                Seikyu_No = Seikyu_No + " " & tblDaityou.Rows(i)(col_図書記号)
                            Else
                                Seikyu_No = tblDaityou.Rows(i)(col_図書記号)
                            End If

                        Else
                            ins_SQL1 = ins_SQL1 + "図書記号" + ","
                            wk_SQL1 = wk_SQL1 + "''" + ","
                            up_SQL1 = up_SQL1 + "図書記号=''" + ","
                        End If
                    End If
                    '((( 巻冊記号 ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_巻冊記号 >= 0 Then
                        If tblDaityou.Rows(i)(col_巻冊記号) <> "" Then
                            ins_SQL1 = ins_SQL1 + "巻冊記号" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_巻冊記号)) + ","
                            up_SQL1 = up_SQL1 + "巻冊記号=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_巻冊記号)) + ","
                            If Not Seikyu_No = "" Then
                                Seikyu_No = Seikyu_No + " " & tblDaityou.Rows(i)(col_巻冊記号)
                            Else
                                Seikyu_No = tblDaityou.Rows(i)(col_巻冊記号)
                            End If
                        Else
                            ins_SQL1 = ins_SQL1 + "巻冊記号" + ","
                            wk_SQL1 = wk_SQL1 + "''" + ","
                            up_SQL1 = up_SQL1 + "巻冊記号=''" + ","
                        End If
                    End If

                    ' 請求番号 is written for every row, even when none of its source columns exist.
                    ' An update can therefore set it to ''. Example: parts "A", "913.6", "Ab", "2"
                    ' give "A 913.6 Ab 2". With 分類記号 empty they give "A Ab 2".
                    If Not Seikyu_No = "" Then
                        ins_SQL1 = ins_SQL1 + "請求番号" + ","
                        wk_SQL1 = wk_SQL1 + SqlParam(sqlql, Seikyu_No) + ","
                        up_SQL1 = up_SQL1 + "請求番号=" + SqlParam(sqlql, Seikyu_No) + ","
                    Else
                        ins_SQL1 = ins_SQL1 + "請求番号" + ","
                        wk_SQL1 = wk_SQL1 + "''" + ","
                        up_SQL1 = up_SQL1 + "請求番号=''" + ","
                    End If

                    '((( 出版社 ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_出版社 >= 0 Then
                        If tblDaityou.Rows(i)(col_出版社) <> "" Then
                            ins_SQL2 = ins_SQL2 + "出版社" + ","
                            wk_SQL2 = wk_SQL2 + SqlParam(sqlql, tblDaityou.Rows(i)(col_出版社)) + ","
                            upd_SQL = upd_SQL + "出版社=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_出版社)) + ","
                        Else
                            ins_SQL2 = ins_SQL2 + "出版社" + ","
                            wk_SQL2 = wk_SQL2 + "''" + ","
                            upd_SQL = upd_SQL + "出版社=''" + ","
                        End If
                    End If
                    '((( 版年 ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_版年 >= 0 Then
                        ' 版年 takes NULL rather than '' for an empty cell, as do 本体価格, 価格, 受入日,
                        ' 除籍年月日, 除籍番号 and 不明日 below and above.
                        If tblDaityou.Rows(i)(col_版年) <> "" Then
                            ins_SQL2 = ins_SQL2 + "版年" + ","
                            wk_SQL2 = wk_SQL2 + "" + SqlParam(sqlql, tblDaityou.Rows(i)(col_版年)) + "" + ","
                            upd_SQL = upd_SQL + "版年=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_版年)) + ","
                        Else
                            ins_SQL2 = ins_SQL2 + "版年" + ","
                            wk_SQL2 = wk_SQL2 + "NULL" + ","
                            upd_SQL = upd_SQL + "版年=NULL" + ","
                        End If
                    End If
                    '((( 頁数 ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_頁数 >= 0 Then
                        If tblDaityou.Rows(i)(col_頁数) <> "" Then
                            ins_SQL2 = ins_SQL2 + "頁数" + ","
                            wk_SQL2 = wk_SQL2 + SqlParam(sqlql, tblDaityou.Rows(i)(col_頁数)) + ","
                            upd_SQL = upd_SQL + "頁数=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_頁数)) + ","
                        Else
                            ins_SQL2 = ins_SQL2 + "頁数" + ","
                            wk_SQL2 = wk_SQL2 + "''" + ","
                            upd_SQL = upd_SQL + "頁数=''" + ","
                        End If
                    End If
                    '((( 判型 ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_判型 >= 0 Then
                        If tblDaityou.Rows(i)(col_判型) <> "" Then
                            ins_SQL2 = ins_SQL2 + "判型" + ","
                            wk_SQL2 = wk_SQL2 + SqlParam(sqlql, tblDaityou.Rows(i)(col_判型)) + ","
                            upd_SQL = upd_SQL + "判型=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_判型)) + ","
                        Else
                            ins_SQL2 = ins_SQL2 + "判型" + ","
                            wk_SQL2 = wk_SQL2 + "''" + ","
                            upd_SQL = upd_SQL + "判型=''" + ","
                        End If
                    End If
                    '((( 本体価格 ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_本体価格 >= 0 Then
                        ' The price text is passed as a string parameter and converted by SQL
                        ' Server. A value it cannot convert makes the statement throw into the row
                        ' Catch.
                        If tblDaityou.Rows(i)(col_本体価格) <> "" Then
                            ins_SQL2 = ins_SQL2 + "本体価格" + ","
                            wk_SQL2 = wk_SQL2 + SqlParam(sqlql, tblDaityou.Rows(i)(col_本体価格)) + ","
                            upd_SQL = upd_SQL + "本体価格=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_本体価格)) + ","
                        Else
                            ins_SQL2 = ins_SQL2 + "本体価格" + ","
                            wk_SQL2 = wk_SQL2 + "NULL" + ","
                            upd_SQL = upd_SQL + "本体価格=NULL" + ","
                        End If
                    End If
                    '((( TRCMARCNO ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_TRCMARCNO >= 0 Then
                        If tblDaityou.Rows(i)(col_TRCMARCNO) <> "" Then
                            ins_SQL2 = ins_SQL2 + "TRCMARCNO" + ","
                            wk_SQL2 = wk_SQL2 + SqlParam(sqlql, tblDaityou.Rows(i)(col_TRCMARCNO)) + ","
                            upd_SQL = upd_SQL + "TRCMARCNO=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_TRCMARCNO)) + ","
                        Else
                            ins_SQL2 = ins_SQL2 + "TRCMARCNO" + ","
                            wk_SQL2 = wk_SQL2 + "''" + ","
                            upd_SQL = upd_SQL + "TRCMARCNO=''" + ","
                        End If
                    End If
                    '((( 内容紹介 ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_内容紹介 >= 0 Then
                        If tblDaityou.Rows(i)(col_内容紹介) <> "" Then
                            ins_SQL2 = ins_SQL2 + "内容紹介" + ","
                            wk_SQL2 = wk_SQL2 + SqlParam(sqlql, tblDaityou.Rows(i)(col_内容紹介)) + ","
                            upd_SQL = upd_SQL + "内容紹介=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_内容紹介)) + ","
                        Else
                            ins_SQL2 = ins_SQL2 + "内容紹介" + ","
                            wk_SQL2 = wk_SQL2 + "''" + ","
                            upd_SQL = upd_SQL + "内容紹介=''" + ","
                        End If
                    End If
                    '((( 件名 ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_件名 >= 0 Then
                        If tblDaityou.Rows(i)(col_件名) <> "" Then
                            ins_SQL2 = ins_SQL2 + "件名" + ","
                            wk_SQL2 = wk_SQL2 + SqlParam(sqlql, tblDaityou.Rows(i)(col_件名)) + ","
                            upd_SQL = upd_SQL + "件名=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_件名)) + ","
                        Else
                            ins_SQL2 = ins_SQL2 + "件名" + ","
                            wk_SQL2 = wk_SQL2 + "''" + ","
                            upd_SQL = upd_SQL + "件名=''" + ","
                        End If
                    End If
                    '((( 財源 ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_財源 >= 0 Then
                        ' From 財源 on, fields go back to the Ｔ＿図書 family (ins_SQL1, wk_SQL1,
                        ' up_SQL1).
                        If tblDaityou.Rows(i)(col_財源) <> "" Then
                            ins_SQL1 = ins_SQL1 + "財源" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_財源)) + ","
                            up_SQL1 = up_SQL1 + "財源=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_財源)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "財源" + ","
                            wk_SQL1 = wk_SQL1 + "''" + ","
                            up_SQL1 = up_SQL1 + "財源=''" + ","
                        End If
                    End If
                    '((( 受入先 ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_受入先 >= 0 Then
                        If tblDaityou.Rows(i)(col_受入先) <> "" Then
                            ins_SQL1 = ins_SQL1 + "受入先" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_受入先)) + ","
                            up_SQL1 = up_SQL1 + "受入先=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_受入先)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "受入先" + ","
                            wk_SQL1 = wk_SQL1 + "''" + ","
                            up_SQL1 = up_SQL1 + "受入先=''" + ","
                        End If
                    End If
                    '((( 価格 ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_価格 >= 0 Then
                        If tblDaityou.Rows(i)(col_価格) <> "" Then
                            ins_SQL1 = ins_SQL1 + "価格" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_価格)) + ","
                            up_SQL1 = up_SQL1 + "価格=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_価格)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "価格" + ","
                            wk_SQL1 = wk_SQL1 + "NULL" + ","
                            up_SQL1 = up_SQL1 + "価格=NULL" + ","
                        End If
                    End If
                    '((( 保管場所 ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_保管場所 >= 0 Then
                        If tblDaityou.Rows(i)(col_保管場所) <> "" Then
                            ins_SQL1 = ins_SQL1 + "保管場所" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_保管場所)) + ","
                            up_SQL1 = up_SQL1 + "保管場所=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_保管場所)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "保管場所" + ","
                            wk_SQL1 = wk_SQL1 + "''" + ","
                            up_SQL1 = up_SQL1 + "保管場所=''" + ","
                        End If
                    End If
                    '((( 別置記号 ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_別置記号 >= 0 Then
                        If tblDaityou.Rows(i)(col_別置記号) <> "" Then
                            ins_SQL1 = ins_SQL1 + "別置記号" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_別置記号)) + ","
                            up_SQL1 = up_SQL1 + "別置記号=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_別置記号)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "別置記号" + ","
                            wk_SQL1 = wk_SQL1 + "''" + ","
                            up_SQL1 = up_SQL1 + "別置記号=''" + ","
                        End If
                    End If
                    '((( 備考 ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_備考 >= 0 Then
                        If tblDaityou.Rows(i)(col_備考) <> "" Then
                            ins_SQL1 = ins_SQL1 + "備考" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_備考)) + ","
                            up_SQL1 = up_SQL1 + "備考=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_備考)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "備考" + ","
                            wk_SQL1 = wk_SQL1 + "''" + ","
                            up_SQL1 = up_SQL1 + "備考=''" + ","
                        End If
                    End If
                    '((( 付記事項 ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_付記事項 >= 0 Then
                        If tblDaityou.Rows(i)(col_付記事項) <> "" Then
                            ins_SQL1 = ins_SQL1 + "付記事項" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_付記事項)) + ","
                            up_SQL1 = up_SQL1 + "付記事項=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_付記事項)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "付記事項" + ","
                            wk_SQL1 = wk_SQL1 + "''" + ","
                            up_SQL1 = up_SQL1 + "付記事項=''" + ","
                        End If
                    End If
                    '((( 注記 ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_注記 >= 0 Then
                        If tblDaityou.Rows(i)(col_注記) <> "" Then
                            ins_SQL1 = ins_SQL1 + "注記" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_注記)) + ","
                            up_SQL1 = up_SQL1 + "注記=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_注記)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "注記" + ","
                            wk_SQL1 = wk_SQL1 + "''" + ","
                            up_SQL1 = up_SQL1 + "注記=''" + ","
                        End If
                    End If
                    '((( 除籍フラグ ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_除籍フラグ >= 0 Then
                        ' Five flags get 0 even when their column is absent: 除籍フラグ, 不明図書フラグ,
                        ' 帯出禁止フラグ, バーコード印刷済フラグ and 背ラベル印刷済フラグ. An update therefore resets each of
                        ' them unless the sheet supplies a value.
                        If tblDaityou.Rows(i)(col_除籍フラグ) <> "" Then
                            ins_SQL1 = ins_SQL1 + "除籍フラグ" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_除籍フラグ)) + ","
                            up_SQL1 = up_SQL1 + "除籍フラグ=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_除籍フラグ)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "除籍フラグ" + ","
                            wk_SQL1 = wk_SQL1 + "0" + ","
                            up_SQL1 = up_SQL1 + "除籍フラグ=0" + ","
                        End If
                    Else
                        ins_SQL1 = ins_SQL1 + "除籍フラグ" + ","
                        wk_SQL1 = wk_SQL1 + "0" + ","
                        up_SQL1 = up_SQL1 + "除籍フラグ=0" + ","
                    End If
                    '((( 除籍年月日 ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_除籍年月日 >= 0 Then
                        If tblDaityou.Rows(i)(col_除籍年月日) <> "" Then
                            ins_SQL1 = ins_SQL1 + "除籍年月日" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_除籍年月日)) + ","
                            up_SQL1 = up_SQL1 + "除籍年月日=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_除籍年月日)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "除籍年月日" + ","
                            wk_SQL1 = wk_SQL1 + "NULL" + ","
                            up_SQL1 = up_SQL1 + "除籍年月日=Null" + ","
                        End If
                    End If
                    '((( 除籍番号 ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_除籍番号 >= 0 Then
                        ' 除籍番号 goes through SqlParam like the other fields. The empty strings
                        ' joined around the parameter name do not change the text.
                        If tblDaityou.Rows(i)(col_除籍番号) <> "" Then
                            ins_SQL1 = ins_SQL1 + "除籍番号" + ","
                            wk_SQL1 = wk_SQL1 + "" + SqlParam(sqlql, tblDaityou.Rows(i)(col_除籍番号)) + "" + ","
                            up_SQL1 = up_SQL1 + "除籍番号=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_除籍番号)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "除籍番号" + ","
                            wk_SQL1 = wk_SQL1 + "NULL" + ","
                            up_SQL1 = up_SQL1 + "除籍番号=NULL" + ","
                        End If
                    End If
                    '((( 除籍理由 ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_除籍理由 >= 0 Then
                        If tblDaityou.Rows(i)(col_除籍理由) <> "" Then
                            ins_SQL1 = ins_SQL1 + "除籍理由" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_除籍理由)) + ","
                            up_SQL1 = up_SQL1 + "除籍理由=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_除籍理由)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "除籍理由" + ","
                            wk_SQL1 = wk_SQL1 + "''" + ","
                            up_SQL1 = up_SQL1 + "除籍理由=''" + ","
                        End If
                    End If
                    '((( 不明図書フラグ ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_不明図書フラグ >= 0 Then
                        If tblDaityou.Rows(i)(col_不明図書フラグ) <> "" Then
                            ins_SQL1 = ins_SQL1 + "不明図書フラグ" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_不明図書フラグ)) + ","
                            up_SQL1 = up_SQL1 + "不明図書フラグ=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_不明図書フラグ)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "不明図書フラグ" + ","
                            wk_SQL1 = wk_SQL1 + "0" + ","
                            up_SQL1 = up_SQL1 + "不明図書フラグ=0" + ","
                        End If
                    Else
                        ins_SQL1 = ins_SQL1 + "不明図書フラグ" + ","
                        wk_SQL1 = wk_SQL1 + "0" + ","
                        up_SQL1 = up_SQL1 + "不明図書フラグ=0" + ","
                    End If
                    '((( 不明日 ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_不明日 >= 0 Then
                        If tblDaityou.Rows(i)(col_不明日) <> "" Then
                            ins_SQL1 = ins_SQL1 + "不明日" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_不明日)) + ","
                            up_SQL1 = up_SQL1 + "不明日=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_不明日)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "不明日" + ","
                            wk_SQL1 = wk_SQL1 + "NULL" + ","
                            up_SQL1 = up_SQL1 + "不明日=Null" + ","
                        End If
                    End If
                    '((( 不明理由 ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_不明理由 >= 0 Then
                        If tblDaityou.Rows(i)(col_不明理由) <> "" Then
                            ins_SQL1 = ins_SQL1 + "不明理由" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_不明理由)) + ","
                            up_SQL1 = up_SQL1 + "不明理由=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_不明理由)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "不明理由" + ","
                            wk_SQL1 = wk_SQL1 + "''" + ","
                            up_SQL1 = up_SQL1 + "不明理由=''" + ","
                        End If
                    End If
                    '((( 不明図書回数 ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_不明図書回数 >= 0 Then
                        ' Unlike the flags, 不明図書回数 drops out entirely when its column is absent.
                        ' It becomes 0 only for an empty cell.
                        If tblDaityou.Rows(i)(col_不明図書回数) <> "" Then
                            ins_SQL1 = ins_SQL1 + "不明図書回数" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_不明図書回数)) + ","
                            up_SQL1 = up_SQL1 + "不明図書回数=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_不明図書回数)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "不明図書回数" + ","
                            wk_SQL1 = wk_SQL1 + "0" + ","
                            up_SQL1 = up_SQL1 + "不明図書回数=0" + ","
                        End If
                    End If
                    '((( 帯出禁止フラグ ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_帯出禁止フラグ >= 0 Then
                        If tblDaityou.Rows(i)(col_帯出禁止フラグ) <> "" Then
                            ins_SQL1 = ins_SQL1 + "帯出禁止フラグ" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_帯出禁止フラグ)) + ","
                            up_SQL1 = up_SQL1 + "帯出禁止フラグ=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_帯出禁止フラグ)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "帯出禁止フラグ" + ","
                            wk_SQL1 = wk_SQL1 + "0" + ","
                            up_SQL1 = up_SQL1 + "帯出禁止フラグ=0" + ","
                        End If
                    Else
                        ins_SQL1 = ins_SQL1 + "帯出禁止フラグ" + ","
                        wk_SQL1 = wk_SQL1 + "0" + ","
                        up_SQL1 = up_SQL1 + "帯出禁止フラグ=0" + ","
                    End If
                    '((( バーコード印刷済フラグ ))) """"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_バーコード印刷済フラグ >= 0 Then
                        If tblDaityou.Rows(i)(col_バーコード印刷済フラグ) <> "" Then
                            ins_SQL1 = ins_SQL1 + "バーコード印刷済フラグ" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_バーコード印刷済フラグ)) + ","
                            up_SQL1 = up_SQL1 + "バーコード印刷済フラグ=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_バーコード印刷済フラグ)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "バーコード印刷済フラグ" + ","
                            wk_SQL1 = wk_SQL1 + "0" + ","
                            up_SQL1 = up_SQL1 + "バーコード印刷済フラグ=0" + ","
                        End If
                    Else
                        ins_SQL1 = ins_SQL1 + "バーコード印刷済フラグ" + ","
                        wk_SQL1 = wk_SQL1 + "0" + ","
                        up_SQL1 = up_SQL1 + "バーコード印刷済フラグ=0" + ","
                    End If
                    '((( 背ラベル印刷済フラグ ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_背ラベル印刷済フラグ >= 0 Then
                        If tblDaityou.Rows(i)(col_背ラベル印刷済フラグ) <> "" Then
                            ins_SQL1 = ins_SQL1 + "背ラベル印刷済フラグ" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_背ラベル印刷済フラグ)) + ","
                            up_SQL1 = up_SQL1 + "背ラベル印刷済フラグ=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_背ラベル印刷済フラグ)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "背ラベル印刷済フラグ" + ","
                            wk_SQL1 = wk_SQL1 + "0" + ","
                            up_SQL1 = up_SQL1 + "背ラベル印刷済フラグ=0" + ","
                        End If
                    Else
                        ins_SQL1 = ins_SQL1 + "背ラベル印刷済フラグ" + ","
                        wk_SQL1 = wk_SQL1 + "0" + ","
                        up_SQL1 = up_SQL1 + "背ラベル印刷済フラグ=0" + ","
                    End If
                    '((( 任意項目 ))) """""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    If col_任意項目 >= 0 Then
                        If tblDaityou.Rows(i)(col_任意項目) <> "" Then
                            ins_SQL1 = ins_SQL1 + "任意項目" + ","
                            wk_SQL1 = wk_SQL1 + SqlParam(sqlql, tblDaityou.Rows(i)(col_任意項目)) + ","
                            up_SQL1 = up_SQL1 + "任意項目=" + SqlParam(sqlql, tblDaityou.Rows(i)(col_任意項目)) + ","
                        Else
                            ins_SQL1 = ins_SQL1 + "任意項目" + ","
                            wk_SQL1 = wk_SQL1 + "''" + ","
                            up_SQL1 = up_SQL1 + "任意項目=''" + ","
                        End If
                    End If
                    '"""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
                    ins_SQL1 = ins_SQL1 + "点検フラグ" + ","
                    wk_SQL1 = wk_SQL1 + "0" + ","

                    ins_SQL1 = ins_SQL1 + "選択" + ","
                    wk_SQL1 = wk_SQL1 + "0" + ","
                    up_SQL1 = up_SQL1 + "選択=0" + ","

                    ' ins_SQL1 and wk_SQL1 are cut without a length check because 請求番号, 点検フラグ and
                    ' 選択 are appended on every row, so neither is ever empty here.
                    ins_SQL1 = Microsoft.VisualBasic.Left(ins_SQL1, Microsoft.VisualBasic.Len(ins_SQL1) - 1)
                    wk_SQL1 = Microsoft.VisualBasic.Left(wk_SQL1, Microsoft.VisualBasic.Len(wk_SQL1) - 1)

                    If Microsoft.VisualBasic.Len(up_SQL1) > 0 Then
                        up_SQL1 = Microsoft.VisualBasic.Left(up_SQL1, Microsoft.VisualBasic.Len(up_SQL1) - 1)
                    End If

                    ' The detail lists can be empty when every detail column is absent and the
                    ' ISBN cell is empty. The length checks and the If expressions in the detail
                    ' INSERT cover that case.
                    If Microsoft.VisualBasic.Len(ins_SQL2) > 0 Then
                        ins_SQL2 = Microsoft.VisualBasic.Left(ins_SQL2, Microsoft.VisualBasic.Len(ins_SQL2) - 1)
                    End If

                    If wk_SQL2 = "" Then
                        wk_SQL2 = ""
                    Else
                        wk_SQL2 = Microsoft.VisualBasic.Left(wk_SQL2, Microsoft.VisualBasic.Len(wk_SQL2) - 1)
                    End If

                    ' An empty upd_SQL stays empty. The existing-record path below then writes a
                    ' SET that only assigns ID.
                    If upd_SQL = "" Then
                        upd_SQL = ""
                    Else
                        upd_SQL = Microsoft.VisualBasic.Left(upd_SQL, Microsoft.VisualBasic.Len(upd_SQL) - 1)
                    End If
                    Set_Insert = ""
                    Set_Insert1 = ""
                    Set_Update1 = ""
                    Set_Update2 = ""

                    ' The last column of tblDaityou picks the path. When it is not "0", its value
                    ' becomes the ID of a new Ｔ＿図書 row, and no Ｔ＿図書詳細 row is inserted.
                    ' When it is "0", new rows take their ID from Max_ID instead.
                    If tblDaityou.Rows(i)(tblDaityou.Columns.Count - 1) <> "0" Then
                        ' With rb_Up selected, the detail row whose ID is in the third-to-last
                        ' column is updated first. This happens whichever value the second-to-last
                        ' column holds, including before the Ｔ＿図書 insert below.
                        If rb_Up.Checked = True Then
                            Set_Update2 = "UPDATE Ｔ＿図書詳細 SET "
                            Set_Update2 = Set_Update2 + upd_SQL + " "

                            ' The ID in the third-to-last column is sent as a string parameter and
                            ' converted by SQL Server for the comparison.
                            Set_Update2 = Set_Update2 + "Where ID=" + SqlParam(sqlql, tblDaityou.Rows(i)(tblDaityou.Columns.Count - 3))

                            sqlql.CommandText = Set_Update2
                            sqlql.ExecuteNonQuery()
                        End If
                        ' The second-to-last column picks the statement: "1" updates and "0"
                        ' inserts. Any other value adds no further statement on this path.
                        If tblDaityou.Rows(i)(tblDaityou.Columns.Count - 2) = "1" Then
                            '11.1.28 ↓ 登録番号のところ 存在しない時更新かける箇所
                            If rb_Up.Checked = True Then
                                ' When up_SQL1 is non-empty, Ｔ＿図書 is updated by the ID in the
                                ' fourth-to-last column, not by 登録番号.
                                If Not up_SQL1 = "" Then
                                    Set_Update1 = "UPDATE Ｔ＿図書 SET "
                                    Set_Update1 = Set_Update1 + up_SQL1 + " "
                                    Set_Update1 = Set_Update1 + "Where ID=" + SqlParam(sqlql, tblDaityou.Rows(i)(tblDaityou.Columns.Count - 4))

                                    sqlql.CommandText = Set_Update1
                                    sqlql.ExecuteNonQuery()
                                End If
                                '11.1.28 ↑ 登録番号のところ 存在しない時更新かける箇所
                            End If
                        ElseIf tblDaityou.Rows(i)(tblDaityou.Columns.Count - 2) = "0" Then
                            Set_Insert = "INSERT INTO Ｔ＿図書 ("
                            Set_Insert = Set_Insert + ins_SQL1 + ",ID) VALUES("
                            ' The last column's value becomes the new ID as a string parameter.
                            ' Max_ID is neither used nor advanced on this path unless the row
                            ' fails.
                            Set_Insert = Set_Insert + wk_SQL1 + "," + SqlParam(sqlql, tblDaityou.Rows(i)(tblDaityou.Columns.Count - 1)) + ")"
                            sqlql.CommandText = Set_Insert
                            sqlql.ExecuteNonQuery()
                        End If
                    Else
                        If tblDaityou.Rows(i)(tblDaityou.Columns.Count - 1) = "0" Then
                            If tblDaityou.Rows(i)(tblDaityou.Columns.Count - 2) = "1" Then
                                ' WK_ID is called for every row on this path, even with rb_NoUp
                                ' selected, where its result goes unused.
                                w_Id = 0
                                ' w_Id comes from WK_ID for this row's 登録番号. If the row had no
                                ' 登録番号, Toroku_No is still the "" set at the top of the row.
                                w_Id = WK_ID(Toroku_No)
                                ' With rb_NoUp selected, nothing is written for this row, and the
                                ' record already holding this 登録番号 is left as it is. Max_ID still
                                ' advances below.
                                If rb_NoUp.Checked = True Then
                                    '登録番号が図書テーブルに存在していたら 重複としてスルーする処理

                                End If
                                If rb_Up.Checked = True Then

                                    ' Both updates also assign ID=w_Id. Ｔ＿図書 is matched by 登録番号
                                    ' and gets w_Id as its ID, and Ｔ＿図書詳細 is then matched by that
                                    ' same w_Id.
                                    Set_Update1 = "UPDATE Ｔ＿図書 SET "
                                    ' Assigning ID alone keeps the SET clause non-empty, so the
                                    ' statement stays valid when no Ｔ＿図書 field was collected.
                                    If up_SQL1 = "" Then
                                        Set_Update1 = Set_Update1 + "ID=" & w_Id & " "
                                    Else
                                        Set_Update1 = Set_Update1 + up_SQL1 + ",ID=" & w_Id & " "
                                    End If
                                    ' The match is on the parameterised 登録番号. When Toroku_No is
                                    ' "", the statement updates rows whose 登録番号 is the empty
                                    ' string.
                                    Set_Update1 = Set_Update1 + "Where 登録番号=" + SqlParam(sqlql, Toroku_No)
                                    sqlql.CommandText = Set_Update1
                                    sqlql.ExecuteNonQuery()

                                    Set_Update2 = "UPDATE Ｔ＿図書詳細 SET "
                                    ' With no detail fields, the statement becomes SET ID=w_Id
                                    ' WHERE ID=w_Id. It changes nothing but still runs without a
                                    ' syntax error.
                                    If upd_SQL = "" Then
                                        Set_Update2 = Set_Update2 + "ID=" & w_Id & " "
                                    Else
                                        Set_Update2 = Set_Update2 + upd_SQL + ",ID=" & w_Id & " "
                                    End If
                                    Set_Update2 = Set_Update2 + "Where ID=" & w_Id
                                    sqlql.CommandText = Set_Update2
                                    sqlql.ExecuteNonQuery()
                                End If
                            ElseIf tblDaityou.Rows(i)(tblDaityou.Columns.Count - 2) = "0" Then
                                ' The new-record path writes Ｔ＿図書 first and Ｔ＿図書詳細 second. If the
                                ' second insert throws, the first stays in place, and the row
                                ' Catch still moves Max_ID on.
                                Set_Insert = "INSERT INTO Ｔ＿図書 ("
                                Set_Insert = Set_Insert + ins_SQL1 + ",ID) VALUES("
                                ' Max_ID is concatenated as an integer rather than passed as a
                                ' parameter. The same value goes into Ｔ＿図書詳細 below, so the pair
                                ' shares one ID.
                                Set_Insert = Set_Insert + wk_SQL1 + "," & Max_ID & ")"
                                sqlql.CommandText = Set_Insert
                                sqlql.ExecuteNonQuery()

                                Set_Insert1 = "INSERT INTO Ｔ＿図書詳細 ("
                                ' When ins_SQL2 is empty, the If drops the separating comma, so
                                ' the column list is just "ID". The value list uses the same test
                                ' so both lists stay aligned.
                                Set_Insert1 = Set_Insert1 + If(ins_SQL2 = "", "", ins_SQL2 + ",") + "ID) VALUES("
                                Set_Insert1 = Set_Insert1 + If(wk_SQL2 = "", "", wk_SQL2 + ",") & Max_ID & ")"
                                sqlql.CommandText = Set_Insert1
                                sqlql.ExecuteNonQuery()
                            End If

                            ' This also runs for existing-record rows and for rows whose
                            ' second-to-last column is neither "0" nor "1". Those rows use up an
                            ' ID without writing one.
                            Max_ID = Max_ID + 1
                        End If
                    End If
                Catch ex As Exception
                    ' A failing row is reported and the loop moves on to the next one. No
                    ' transaction wraps a row's statements, so any statement of this row that
                    ' already ran stays in the database. Max_ID still advances here, so a later
                    ' row never reuses an ID this row may have taken.
                    MessageBox.Show(ex.ToString)
                    Max_ID = Max_ID + 1
                    Seikyu_No = ""
                End Try
                ' Seikyu_No must be cleared before the next row. Otherwise a row with no media code
                ' would append its classification to the previous row's call number.
                Seikyu_No = ""

            Next

        Catch ex As Exception
            ' This Catch handles failures outside the per-row Try, such as opening the connection.
            ' The loop does not resume after it.
            MessageBox.Show(ex.ToString)
            sqlcn.Close()
        End Try

        ' SqlConnection.Close does not throw on a connection that is already closed. A second call
        ' after the outer Catch therefore has no further effect.
        If Not sqlcn Is Nothing Then sqlcn.Close()
        ' The cursor is reset here, after both Try blocks, so every path that reaches the end of
        ' the method restores it.
        Me.Cursor = Cursors.Default

    End Sub

    Private Function SqlParam(ByVal cmd As SqlClient.SqlCommand, ByVal value As Object) As String
        Dim name As String = "@p" & cmd.Parameters.Count
        ' Every value is converted with CStr and added through AddWithValue as a string. SQL
        ' Server converts it to the column's type when the statement runs, so dates, prices and
        ' flags all arrive as text.
        cmd.Parameters.AddWithValue(name, CStr(value))
        Return name
    End Function
End Class
