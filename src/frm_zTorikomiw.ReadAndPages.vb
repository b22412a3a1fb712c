' Imports a tagged bibliographic text file into the form's tblDaityou table and runs a three-step
' import wizard around it. doWork reads the chosen file line by line. It matches a tag that starts
' at character index 5 and splits the text from index 26 on "|" into subfields, each named by its
' first two characters. Values build up in local strings across lines until a line tagged "SYS "
' writes one row and clears them. The Next and Back handlers move between Panel1, Panel2 and
' Panel3 through the shared frmNo counter, and the third Next runs Insert_Zousyo. CreateNo fills
' the Zousyo start and end fields from T＿基本情報 over the form's shared connection objects, and
' CreateDG_Zousyo clears tblDaityou's rows and columns and installs a fresh table style on
' DG_Zousyo.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class frm_zTorikomiw
    Inherits System.Windows.Forms.Form

#Region "メンバー変数"
    'レコードカウンタ
    '接続文字列
    '現在のフレームを表すカウンタ変数
    'テーブルスタイル
    '蔵書  start
    '蔵書  End

    'データベース接続

#End Region

    'ファイルからデータを読込み、データグリッドに表示する
    Private Sub doWork()
        ' kb indexes tblDaityou's columns when a finished record is copied into a new row.
        Dim kb As Int32
        ' Record holds one record's values by position, and that order must match tblDaityou's
        ' column order, because the copy loop assigns slot n to column n.
        Dim Record() As Object
        Dim i As Int32
        Dim sw As System.IO.StreamReader
        ' cnt has two roles: it is the Record index during the row copy and also the progress
        ' counter compared against 30000 after the loop.
        Dim cnt As Int32
        Dim aryT() As String
        Dim AuthorKana As String
        Dim Aryr() As String
        ' NoteFlg stays True while a 50500 note is being gathered across lines into wNote. It must
        ' survive from one line to the next, so it is cleared only after the note is parsed.
        Dim NoteFlg As Boolean
        Dim j As Int32

        Dim TagText As String
        Dim Subfields As String
        Dim Bangou As String
        Dim Bunruikigou As String
        Dim Price As String            '本体価格
        Dim Volume As String            '巻冊記号
        Dim Ttl_Hoka As String               'タイトル関連情報
        Dim Chosya As String

        Dim Contents As String, Series As String
        Dim Publisher As String, PubYear As String
        ' Chk_Material records that AuthorKana already holds one name, so that later names are
        ' joined with a space. It is cleared at each SYS line.
        Dim Pages As String, BookSize As String, SeriesKana As String, TitleKana As String, Chk_Material As Boolean
        Dim SubTitle As String, SubTitleKana As String, NoteAuthor As String

        Dim wNote As String

        Dim wVolume As String

        Dim dr As DataRow                  'データロー
        Dim js As Int32
        Dim line As String          'データを代入するオブジェクト
        Dim tmp As String           '一時的に入れておくオブジェクト
        Dim dataMemo As String
        Dim num As Long

        '-----------------	
        kb = 0
        j = 1
        ' ReDim Record(70) gives 71 slots, 0 to 70, of which 0 to 42 are filled per record. The
        ' copy loop reads Columns.Count minus two slots, so tblDaityou can have at most 73 columns
        ' before the read goes past slot 70 and throws.
        ReDim Record(70)
        cnt = 0
        dr = tblDaityou.NewRow

        'ファイル読込
        sw = New StreamReader(dlgOpen.FileName, System.Text.Encoding.Default)
        ' The reader is opened before this Try, so if the file cannot be opened, the exception
        ' leaves the method without the message box and without the Finally.
        Try
            ' cCount is the amount added to cnt for each line read, and it also sets the step used
            ' in the final fill of the progress bar.
            cCount = 1
            waitDlg.Show()

            ' DoEvents lets the wait dialog paint before reading starts. The same call at the end
            ' of each pass keeps the dialog responsive and lets its abort state change while this
            ' loop runs on the UI thread.
            Application.DoEvents()

            cnt = 0

            ' Several fields are built by appending, so every accumulator must start empty here
            ' and is cleared again after each SYS line.
            Bangou = ""
            Price = ""
            Bunruikigou = ""
            Ttl_Hoka = ""
            Chosya = ""
            Publisher = ""
            PubYear = ""
            Pages = ""
            BookSize = ""
            Series = ""
            TitleKana = ""
            SeriesKana = ""
            AuthorKana = ""
            Contents = ""
            Volume = ""
            wVolume = ""
            SubTitle = ""
            SubTitleKana = ""
            dataMemo = ""
            NoteAuthor = ""

            ' Numbers continue from MAX_TourokuNo. If it returns 120, the first record gets 121
            ' and the next gets 122, because num is incremented after each use.
            num = MAX_TourokuNo() + 1
            Chk_Material = False
            NoteFlg = False
            wNote = ""

            ' wRecCNT counts the records written, one for each SYS line.
            wRecCNT = 0

            ' A record is the run of lines up to and including a SYS line. Values read after the
            ' last SYS line of the file are never written.
            Do Until sw.EndOfStream
                line = sw.ReadLine
                TagText = ""
                Subfields = ""
                i = 0


                ' Only empty lines are skipped. A non-empty line shorter than 5 characters makes
                ' Substring(5) throw, a matched tag line shorter than 26 makes Substring(26)
                ' throw, and either ends the whole read in the Catch.
                If Len(line) > 0 Then
                    ' Every tag check includes a trailing space, which keeps "500 " from matching
                    ' a line tagged "50500 " and "8800 " from matching one tagged "88000 ".
                    TagText = line.Substring(5)
                    If TagText.StartsWith("020 ") Then
                        Subfields = line.Substring(26)
                        Aryr = Subfields.Split("|")
                        i = Aryr.Length
                        For j = 0 To i - 1
                            tmp = ""
                            tmp = Aryr(j)
                            If tmp <> "" Then
                                ' Subfields ending in "(set)", or ending in ") :" once trailing
                                ' blanks are trimmed, are skipped entirely. Each later "a " or "c
                                ' " subfield overwrites the value taken from an earlier one.
                                If Not ((tmp.EndsWith("(set)")) Or (RTrim(tmp).EndsWith(") :"))) Then
                                    If tmp.StartsWith("a ") Then         'ISBN
                                        Bangou = tmp.Substring(2)
                                        ' Only digits are kept, so "a 12-34-5" gives "12345".
                                        Bangou = Regex.Replace(Bangou, "[^0-9]", "")
                                    End If
                                    If tmp.StartsWith("c ") Then
                                        Price = tmp.Substring(2)
                                        ' Keeping only digits ("c 1,200円" gives "1200") is what
                                        ' lets the CInt at the SYS line convert the price.
                                        Price = Regex.Replace(Price, "[^0-9]", "")
                                    End If
                                End If
                            End If
                        Next
                    End If
                    If TagText.StartsWith("084 ") Then
                        Subfields = line.Substring(26)
                        Aryr = Subfields.Split("|")
                        i = Aryr.Length
                        For j = 0 To i - 1
                            tmp = ""
                            tmp = Aryr(j)
                            If tmp <> "" Then
                                If tmp.StartsWith("a ") Then
                                    ' The character right after "a " must be numeric for the class
                                    ' value to be taken. A subfield of exactly "a " makes
                                    ' Substring(2, 1) throw, and that reaches the Catch.
                                    If IsNumeric(tmp.Substring(2, 1)) Then
                                        Bunruikigou = Trim(tmp.Substring(2))
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' An "a " subfield replaces the title so far, and a "b " subfield appends to
                    ' it. The punctuation strip below runs after every non-empty subfield, not
                    ' only after "a " and "b ".
                    If TagText.StartsWith("24500 ") Then         'タイトル
                        Subfields = line.Substring(26)
                        aryT = Subfields.Split("|")
                        i = aryT.Length
                        For j = 0 To i - 1
                            tmp = ""
                            tmp = aryT(j)
                            If tmp <> "" Then
                                If tmp.StartsWith("a ") Then         'タイトル
                                    Ttl_Hoka = Trim(tmp.Substring(2))
                                End If
                                If tmp.StartsWith("b ") Then
                                    Ttl_Hoka = Ttl_Hoka & Trim(tmp.Substring(2))
                                End If

                                Ttl_Hoka = Ttl_Hoka.Replace(":", "")
                                Ttl_Hoka = Ttl_Hoka.Replace(";", "")
                                Ttl_Hoka = Ttl_Hoka.Replace("/", "")
                                Ttl_Hoka = Ttl_Hoka.Replace(".", "")
                                Ttl_Hoka = Ttl_Hoka.Replace("'", "")
                                Ttl_Hoka = Ttl_Hoka.Replace(",", "")


                                If tmp.StartsWith("c ") Then
                                    ' Chosya is appended to, not replaced, so several "c "
                                    ' subfields, or several 24500 lines in one record, run
                                    ' together with no separator.
                                    Chosya = Chosya & Trim(tmp.Substring(2))
                                    Chosya = Chosya.Replace(":", "")
                                    Chosya = Chosya.Replace(";", "")
                                    Chosya = Chosya.Replace("/", "")
                                    Chosya = Chosya.Replace(".", "")
                                    Chosya = Chosya.Replace("'", "")
                                    Chosya = Chosya.Replace(",", "")
                                End If
                                If tmp.StartsWith("n ") Then
                                    Volume = Trim(tmp.Substring(2))
                                    Volume = Volume.Replace(":", "")
                                    Volume = Volume.Replace(";", "")
                                    Volume = Volume.Replace("/", "")
                                    Volume = Volume.Replace(".", "")
                                    Volume = Volume.Replace("'", "")
                                    Volume = Volume.Replace(",", "")
                                    ' The cleaned volume text is added to the title before Volume
                                    ' is cut down to digits. For example, "n v.2" appends "v2" to
                                    ' Ttl_Hoka and leaves Volume as "2".
                                    Ttl_Hoka = Ttl_Hoka & Volume
                                    Volume = Regex.Replace(Volume, "[^0-9]", "")
                                End If
                            End If
                        Next
                    End If
                    ' Publisher and PubYear are overwritten by each matching subfield, so the last
                    ' one in the record wins.
                    If TagText.StartsWith("260 ") Then
                        Subfields = line.Substring(26)
                        aryT = Subfields.Split("|")
                        i = aryT.Length
                        For j = 0 To i - 1
                            tmp = ""
                            tmp = aryT(j)
                            If tmp <> "" Then
                                If tmp.StartsWith("b ") Then
                                    Publisher = Trim(tmp.Substring(2))
                                    Publisher = Publisher.Replace(":", "")
                                    Publisher = Publisher.Replace(";", "")
                                    Publisher = Publisher.Replace("/", "")
                                    Publisher = Publisher.Replace(".", "")
                                    Publisher = Publisher.Replace("'", "")
                                    Publisher = Publisher.Replace(",", "")

                                End If
                                If tmp.StartsWith("c ") Then
                                    PubYear = Trim(tmp.Substring(2))
                                    PubYear = Regex.Replace(PubYear, "[^0-9]", "")
                                    ' Only the first four digits are kept: "c 2015.3" becomes
                                    ' "20153" and then "2015".
                                    PubYear = Mid(PubYear, 1, 4)
                                    PubYear = StrConv(PubYear, VbStrConv.Narrow)
                                End If
                            End If
                        Next
                    End If
                    ' Pages and BookSize lose the same marks as the other fields plus "+", and a
                    ' later subfield overwrites an earlier one.
                    If TagText.StartsWith("300 ") Then
                        Subfields = line.Substring(26)
                        aryT = Subfields.Split("|")
                        i = aryT.Length
                        For j = 0 To i - 1
                            tmp = ""
                            tmp = aryT(j)
                            If tmp <> "" Then
                                If tmp.StartsWith("a ") Then
                                    Pages = Trim(tmp.Substring(2))
                                    Pages = Pages.Replace(":", "")
                                    Pages = Pages.Replace(";", "")
                                    Pages = Pages.Replace("/", "")
                                    Pages = Pages.Replace(".", "")
                                    Pages = Pages.Replace("'", "")
                                    Pages = Pages.Replace(",", "")
                                    Pages = Pages.Replace("+", "")
                                End If
                                If tmp.StartsWith("c ") Then
                                    BookSize = Trim(tmp.Substring(2))
                                    BookSize = BookSize.Replace(":", "")
                                    BookSize = BookSize.Replace(";", "")
                                    BookSize = BookSize.Replace("/", "")
                                    BookSize = BookSize.Replace(".", "")
                                    BookSize = BookSize.Replace("'", "")
                                    BookSize = BookSize.Replace(",", "")
                                    BookSize = BookSize.Replace("+", "")
                                End If
                            End If
                        Next
                    End If
                    If TagText.StartsWith("4900 ") Then         '巻号注記
                        Subfields = line.Substring(26)
                        aryT = Subfields.Split("|")
                        i = aryT.Length
                        For j = 0 To i - 1
                            tmp = ""
                            tmp = aryT(j)
                            If tmp <> "" Then
                                If tmp.StartsWith("a ") Then
                                    ' Series is appended across subfields and lines, so two "a "
                                    ' subfields join with no separator. It stays empty when no
                                    ' 4900 line appears, which the SYS branch tests.
                                    Series = Series & Trim(tmp.Substring(2))
                                    Series = Series.Replace(":", "")
                                    Series = Series.Replace(";", "")
                                    Series = Series.Replace("/", "")
                                    Series = Series.Replace(".", "")
                                    Series = Series.Replace("'", "")
                                    Series = Series.Replace(",", "")
                                End If
                                If tmp.StartsWith("v ") Then
                                    ' This overwrites any volume number taken from a title "n "
                                    ' subfield, and it is also appended to Series.
                                    Volume = Trim(tmp.Substring(2))
                                    Volume = Volume.Replace(":", "")
                                    Volume = Volume.Replace(";", "")
                                    Volume = Volume.Replace("/", "")
                                    Volume = Volume.Replace(".", "")
                                    Volume = Volume.Replace("'", "")
                                    Volume = Volume.Replace(",", "")
                                    Series = Series & Volume
                                    Volume = Regex.Replace(Volume, "[^0-9]", "")
                                End If
                            End If
                        Next
                    End If
                    ' A "6 " subfield whose trimmed text does not end in "$1" stops reading this
                    ' line. Only the subfields after it are dropped; "a " or "b " values earlier
                    ' in the line are already kept.
                    If TagText.StartsWith("88000 ") Then         'シリーズ
                        Subfields = line.Substring(26)
                        aryT = Subfields.Split("|")
                        i = aryT.Length
                        For j = 0 To i - 1
                            tmp = ""
                            tmp = aryT(j)
                            If tmp <> "" Then
                                If tmp.StartsWith("6 ") Then
                                    If Not RTrim(tmp).EndsWith("$1") Then
                                        Exit For
                                    End If
                                End If
                                If tmp.StartsWith("a ") Then         'シリーズ名
                                    TitleKana = TitleKana & Trim(tmp.Substring(2))
                                End If
                                If tmp.StartsWith("b ") Then         'シリーズ名
                                    TitleKana = TitleKana & Trim(tmp.Substring(2))
                                End If
                                ' The filter runs after every non-empty subfield and keeps only
                                ' the katakana range ア to ン, ー, ASCII digits and letters, and
                                ' spaces. For example, "ヤマダ, タロウ" becomes "ヤマダ タロウ".
                                TitleKana = Regex.Replace(TitleKana, "[^ア-ンー0-9A-Za-z ]", "")
                            End If
                        Next
                    End If

                    ' The "6 " rule works as on 88000 lines. Here "a " text is filtered as it is
                    ' added to SeriesKana.
                    If TagText.StartsWith("8800 ") Then         'シリーズ
                        Subfields = line.Substring(26)
                        aryT = Subfields.Split("|")
                        i = aryT.Length
                        For j = 0 To i - 1
                            tmp = ""
                            tmp = aryT(j)
                            If tmp <> "" Then
                                If tmp.StartsWith("6 ") Then
                                    If Not RTrim(tmp).EndsWith("$1") Then
                                        Exit For
                                    End If
                                End If
                                If tmp.StartsWith("a ") Then         'シリーズ名
                                    SeriesKana = SeriesKana & Trim(tmp.Substring(2))
                                    SeriesKana = Regex.Replace(SeriesKana, "[^ア-ンー0-9A-Za-z ]", "")
                                End If
                                ' The "v " text only loses punctuation before it is appended, so
                                ' it does not pass the katakana filter that "a " text goes
                                ' through.
                                If tmp.StartsWith("v ") Then
                                    wVolume = Trim(tmp.Substring(2))
                                    wVolume = wVolume.Replace(":", "")
                                    wVolume = wVolume.Replace(";", "")
                                    wVolume = wVolume.Replace("/", "")
                                    wVolume = wVolume.Replace(".", "")
                                    wVolume = wVolume.Replace("'", "")
                                    wVolume = wVolume.Replace(",", "")
                                    SeriesKana = SeriesKana & wVolume
                                End If
                            End If
                        Next
                    End If

                    ' Names from both tags and from every "a " subfield collect into AuthorKana
                    ' and are filtered like the 88000 text. Chk_Material puts one space before
                    ' each name after the first, so "ヤマダ" then "スズキ" gives "ヤマダ スズキ".
                    If TagText.StartsWith("AK700 ") Or TagText.StartsWith("AK710 ") Then
                        Subfields = line.Substring(26)
                        Aryr = Subfields.Split("|")
                        i = Aryr.Length
                        For j = 0 To i - 1
                            tmp = ""
                            tmp = Aryr(j)
                            If tmp <> "" Then
                                If tmp.StartsWith("a ") Then
                                    tmp = Trim(tmp.Substring(2))
                                    tmp = Regex.Replace(tmp, "[^ア-ンー0-9A-Za-z ]", "")
                                    If Chk_Material Then
                                        AuthorKana = AuthorKana & " " & tmp
                                    Else
                                        AuthorKana = AuthorKana & tmp
                                        Chk_Material = True
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' A 50500 line opens a note, and its text from index 26 is kept unparsed
                    ' because its subfields can continue on the following lines. A second 50500
                    ' line before parsing is appended with no separator.
                    If TagText.StartsWith("50500 ") Then
                        NoteFlg = True
                        wNote = wNote & line.Substring(26)

                    Else
                        If NoteFlg Then
                            ' Continuation lines have ten spaces where the tag would be. Their
                            ' text is joined with one space unless it already begins with one, so
                            ' text on adjacent lines stays apart.
                            If TagText.StartsWith("          ") Then
                                If Not line.Substring(26).StartsWith(" ") Then
                                    wNote = wNote & " " & line.Substring(26)
                                Else
                                    wNote = wNote & line.Substring(26)
                                End If
                            Else
                                ' This runs before the "SYS " check below on the same line, so
                                ' Contents and NoteAuthor are already filled when a record ends
                                ' right after the note.
                                aryT = wNote.Split("|")
                                i = aryT.Length
                                For j = 0 To i - 1
                                    tmp = ""
                                    tmp = aryT(j)
                                    If tmp <> "" Then
                                        ' Each "t " subfield is added to Contents with a leading
                                        ' space, so Contents begins with a space. "r " subfields
                                        ' join NoteAuthor with no separator and no trimming.
                                        If tmp.StartsWith("t ") Then
                                            Contents = Contents & " " & tmp.Substring(2)
                                            Contents = Contents.Replace(":", "")
                                            Contents = Contents.Replace(";", "")
                                            Contents = Contents.Replace("/", "")
                                            Contents = Contents.Replace(".", "")
                                            Contents = Contents.Replace("'", "")
                                            Contents = Contents.Replace(",", "")
                                        End If
                                        If tmp.StartsWith("r ") Then
                                            NoteAuthor = NoteAuthor & tmp.Substring(2)
                                            NoteAuthor = NoteAuthor.Replace(":", "")
                                            NoteAuthor = NoteAuthor.Replace(";", "")
                                            NoteAuthor = NoteAuthor.Replace("/", "")
                                            NoteAuthor = NoteAuthor.Replace(".", "")
                                            NoteAuthor = NoteAuthor.Replace("'", "")
                                            NoteAuthor = NoteAuthor.Replace(",", "")

                                        End If
                                    End If
                                Next
                                ' Clearing the flag and buffer means each note is parsed once. A
                                ' note still open when the file ends is never parsed.
                                NoteFlg = False
                                wNote = ""
                            End If
                        End If

                    End If

                    ' SubTitle is appended across subfields and lines. Whether it is empty
                    ' decides, at the SYS line, whether SeriesKana moves to SubTitleKana.
                    If TagText.StartsWith("7400 ") Then
                        Subfields = line.Substring(26)
                        aryT = Subfields.Split("|")
                        i = aryT.Length
                        For j = 0 To i - 1
                            tmp = ""
                            tmp = aryT(j)
                            If tmp <> "" Then
                                If tmp.StartsWith("a ") Then
                                    SubTitle = SubTitle & Trim(tmp.Substring(2))
                                    SubTitle = SubTitle.Replace(":", "")
                                    SubTitle = SubTitle.Replace(";", "")
                                    SubTitle = SubTitle.Replace("/", "")
                                    SubTitle = SubTitle.Replace(".", "")
                                    SubTitle = SubTitle.Replace("'", "")
                                    SubTitle = SubTitle.Replace(",", "")

                                End If
                            End If
                        Next
                    End If

                    ' dataMemo gathers every "a " subfield of every 500 line in the record with no
                    ' separator, and it goes to Record(30).
                    If TagText.StartsWith("500 ") Then
                        Subfields = line.Substring(26)
                        aryT = Subfields.Split("|")
                        i = aryT.Length
                        For j = 0 To i - 1
                            tmp = ""
                            tmp = aryT(j)
                            If tmp <> "" Then
                                If tmp.StartsWith("a ") Then
                                    dataMemo = dataMemo & Trim(tmp.Substring(2))
                                    dataMemo = dataMemo.Replace(":", "")
                                    dataMemo = dataMemo.Replace(";", "")
                                    dataMemo = dataMemo.Replace("/", "")
                                    dataMemo = dataMemo.Replace(".", "")
                                    dataMemo = dataMemo.Replace("'", "")
                                    dataMemo = dataMemo.Replace(",", "")

                                End If
                            End If
                        Next
                    End If

                    '--------------------------------------

                    If TagText.StartsWith("SYS ") Then
                        ' The SYS line closes the record: derived fields are settled, Record is
                        ' filled, one row is added, and every accumulator is cleared for the next
                        ' record.
                        wRecCNT = wRecCNT + 1

                        ' With no volume note but with both an 8800 series and a 7400 entry, the
                        ' 8800 series moves to the SubTitleKana column and its own column is left
                        ' empty.
                        If Series = "" And SeriesKana <> "" Then          'シリーズ名
                            If SubTitle <> "" Then
                                SubTitleKana = SeriesKana
                                SeriesKana = ""
                            End If
                        End If
                        ' When the 24500 line gave no "c " author but AK names exist, Chosya takes
                        ' the "r " text parsed from the 50500 note, which may itself be empty.
                        If Chosya = "" And AuthorKana <> "" Then
                            Chosya = NoteAuthor
                        End If
                        ' Resetting here makes the first AK name of the next record start without
                        ' a leading space.
                        Chk_Material = False

                        ' Each value passes through LeftB with the number shown. The kana, class
                        ' and volume values pass through ZenHanHenkan first.
                        Record(0) = LeftB(Bangou, 13)
                        Record(1) = CStr(num)
                        num = num + 1
                        ' The date is formatted as yyyy/MM/dd and taken again for each record, so
                        ' a long read can give different dates to different records.
                        Record(2) = Format(Now(), "yyyy/MM/dd")
                        Record(3) = LeftB(Ttl_Hoka, 255)
                        Record(4) = LeftB(ZenHanHenkan(TitleKana), 255)
                        Record(5) = LeftB(SubTitle, 255)
                        Record(6) = LeftB(ZenHanHenkan(SubTitleKana), 255)

                        Record(7) = LeftB(Series, 255)
                        Record(8) = LeftB(ZenHanHenkan(SeriesKana), 255)
                        Record(9) = LeftB(Chosya, 255)
                        Record(10) = LeftB(ZenHanHenkan(AuthorKana), 255)
                        Record(11) = ""
                        Record(12) = LeftB(ZenHanHenkan(Bunruikigou), 10)
                        Record(13) = ""
                        Record(14) = LeftB(ZenHanHenkan(Volume), 10)
                        Record(15) = LeftB(Publisher, 80)
                        Record(16) = LeftB(PubYear, 4)
                        Record(17) = LeftB(Pages, 50)
                        Record(18) = LeftB(BookSize, 50)
                        ' An empty price stays an empty string. Otherwise the digit text goes
                        ' through LeftB and CInt, so this slot holds an Integer rather than a
                        ' string.
                        If Price = "" Then
                            Record(19) = ""
                        Else
                            Record(19) = CInt(LeftB(Price, 7))
                        End If
                        Record(20) = ""
                        Record(21) = LeftB(Contents, 1000)
                        Record(22) = ""
                        Record(23) = ""
                        Record(24) = ""
                        Record(25) = ""
                        Record(26) = ""
                        Record(27) = ""
                        Record(28) = ""
                        Record(29) = ""
                        Record(30) = LeftB(dataMemo, 255)
                        ' Slots 31, 35 and 39 to 41 hold the text "False", and the other unused
                        ' slots hold empty strings. The copy assigns them as they are.
                        Record(31) = "False"
                        Record(32) = ""
                        Record(33) = ""
                        Record(34) = ""
                        Record(35) = "False"
                        Record(36) = ""
                        Record(37) = ""
                        Record(38) = ""
                        Record(39) = "False"
                        Record(40) = "False"
                        Record(41) = "False"
                        Record(42) = ""

                        ' cnt restarts at 0 as the Record index. With 45 columns, the loop runs kb
                        ' from 0 to 42 and fills slots 0 to 42 exactly, leaving the last two
                        ' columns of the row unassigned.
                        cnt = 0
                        dr = tblDaityou.NewRow
                        For kb = 0 To tblDaityou.Columns.Count - 3
                            dr(kb) = Record(cnt)
                            cnt = cnt + 1
                        Next
                        tblDaityou.Rows.Add(dr)
                        ' AcceptChanges after every add leaves each new row's RowState as
                        ' Unchanged rather than Added.
                        tblDaityou.AcceptChanges()

                        Bangou = ""
                        Price = ""
                        Bunruikigou = ""
                        Ttl_Hoka = ""
                        Chosya = ""
                        Publisher = ""
                        PubYear = ""
                        Pages = ""
                        BookSize = ""
                        Series = ""
                        TitleKana = ""
                        SeriesKana = ""
                        AuthorKana = ""
                        Contents = ""
                        Volume = ""
                        wVolume = ""
                        SubTitle = ""
                        SubTitleKana = ""
                        dataMemo = ""
                        NoteAuthor = ""

                        ' Only the 43 written slots are reset. Slots 43 to 70 keep their initial
                        ' value.
                        For j = 0 To 42
                            Record(j) = ""
                        Next
                    End If
                End If

                ' Because the copy loop reset cnt and counted columns, cnt measures only the lines
                ' read since the last record plus that record's column count.
                cnt = cnt + cCount
                waitDlg.PerformStep()

                ' On abort the method leaves at once. Rows already added stay in tblDaityou, and
                ' Finally still closes the reader.
                If waitDlg.IsAborting = True Then
                    Activate()
                    waitDlg.Hide()
                    Cursor = Cursors.Default
                    Exit Sub
                End If

                Application.DoEvents()
            Loop

            ' The remaining steps are sent until cnt would pass 30000 so that the bar reaches its
            ' end. If cnt is already above 30000, the loop runs zero times.
            For js = 0 To 30000 - cnt
                cnt = cnt + cCount
                waitDlg.PerformStep()
            Next

            cnt = 0                 'カウンタリセット

            Activate()
            waitDlg.Hide()
            Exit Sub
        Catch ex As Exception
            ' The error is shown and reading stops, and rows added before the failing line stay in
            ' tblDaityou. Closing the reader here and again in Finally causes no error, because
            ' closing a StreamReader a second time has no effect.
            MessageBox.Show(ex.ToString)
            waitDlg.Hide()
            sw.Close()
        Finally
            sw.Close()
        End Try
    End Sub

    '蔵書スタート＆蔵書エンド番号の検索
    Private Sub CreateNo()

        Dim strSQL As String
        strSQL = ""

        strSQL = "SELECT 蔵書スタート番号, "
        strSQL = strSQL & "蔵書エンド番号 "
        strSQL = strSQL & "FROM T＿基本情報"

        '２）データの読込み
        Try
            ' 接続文字列設定
            oConn.ConnectionString = Connection
            ' The form-level oConn, oCommand and oDataReader are reused. If oConn is already open,
            ' Open throws, the Catch shows the error, and Finally closes the connection.
            oCommand.Connection = oConn

            ' コマンド設定
            oCommand.CommandText = strSQL

            ' 接続
            oConn.Open()
            oDataReader = oCommand.ExecuteReader()
            ' Only the first row of T＿基本情報 is used. With no rows, reading a column throws and the
            ' Catch shows the error and leaves all four fields unchanged.
            oDataReader.Read()

            ' 前回の発行番号を設定
            If oDataReader("蔵書スタート番号") Is System.DBNull.Value Then
                ' With a null start number, both the digit count and the value are 0.
                ZousyoStart = 0
                ZousyoNoStart = 0
            Else
                ' ZousyoStart takes the length of the value's text and ZousyoNoStart its numeric
                ' value, so a value whose text is "000100" gives 6 and 100.
                ZousyoStart = Len(CStr(oDataReader("蔵書スタート番号")))
                ZousyoNoStart = CDbl(CStr(oDataReader("蔵書スタート番号")))
            End If

            If oDataReader("蔵書エンド番号") Is System.DBNull.Value Then
                ' With a null end number, the defaults are a width of ten digits and 9999999999,
                ' the largest number of that width.
                ZousyoEnd = 10
                ZousyoNoEnd = 9999999999
            Else
                ZousyoEnd = Len(CStr(oDataReader("蔵書エンド番号")))
                ZousyoNoEnd = CDbl(oDataReader("蔵書エンド番号"))
            End If

        Catch ex As Exception
            ' On any error the message is shown, and fields not yet assigned keep their earlier
            ' values.
            MessageBox.Show(ex.ToString)
        Finally
            ' oDataReader and oConn are form fields, so they are closed here, whether or not an
            ' error was shown.
            If oDataReader IsNot Nothing Then
                oDataReader.Close()
            End If
            If oConn IsNot Nothing Then
                oConn.Close()
            End If
        End Try
    End Sub

#Region "ボタン"
    'キャンセルクリックイベント
    Private Sub btn_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Cancel.Click
        ' frmNo returns to 0 before closing, the same as after a finished import.
        frmNo = 0
        Me.Close()
    End Sub

    '次へ＞クリックイベント
    Private Sub btn_Next_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Next.Click
        Dim i As Int32

        ' frmNo holds the step being shown. Any value other than 1, 2 or 3 makes Next do nothing.
        Select Case frmNo '表示していたフレーム番号によって操作を決定

            Case 1
                '１面目の時の次へボタンクリック
                'フレーム２を表示
                frmNo = 2
                Panel1.Visible = False
                Panel2.Visible = True
                Panel3.Visible = False
                btn_Back.Enabled = True
                cmb_Koumoku.Visible = True
                ' The combo box keeps its top, width and height and only moves to x = 85.
                cmb_Koumoku.SetBounds(85, cmb_Koumoku.Top, cmb_Koumoku.Width, cmb_Koumoku.Height)
                ' AcceptChanges marks the table's current rows as unchanged as step 2 begins.
                tblDaityou.AcceptChanges()

            Case 2
                '２面目の時の次へボタンクリック
                Dim l_pcFlg As Boolean = False                      '必須項目、「登録番号」チェックフラグ
                ' Step 3 is refused unless some column's Caption, not its ColumnName, is 登録番号.
                ' Without one, frmNo stays 2 and the panels do not change.
                For i = 0 To tblDaityou.Columns.Count - 1
                    If tblDaityou.Columns(i).Caption = "登録番号" Then
                        l_pcFlg = True
                        Exit For
                    End If
                Next
                If l_pcFlg = False Then
                    MessageBox.Show("必須項目の「登録番号」が指定されていません。", "テキスト取込み時エラー", _
                                MessageBoxButtons.OK, _
                                MessageBoxIcon.Error)
                    Exit Sub
                End If

                'フレーム３を表示
                frmNo = 3
                '次へ、などのスイッチを切り替え、コントロールの設置
                Label6.Visible = False
                rb_Up.Visible = False
                rb_NoUp.Visible = False
                Panel1.Visible = False
                Panel2.Visible = False
                Panel3.Visible = True
                ' Next becomes the run button for step 3, and the Back handler restores its
                ' caption.
                btn_Next.Text = "実行"

                ' Torikomi_Check runs each time step 3 is entered, including after going back to
                ' step 2 and forward again.
                Torikomi_Check()

            Case 3
                '３面目の時の次へボタンクリック
                '実行処理

                Call Insert_Zousyo()

                ' frmNo returns to 0 and the form closes only when the message box returns OK.
                If MessageBox.Show("取り込みが終了しました。", "取込み終了", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Information) = Windows.Forms.DialogResult.OK Then
                    frmNo = 0
                    Me.Close()
                End If

        End Select


    End Sub

    '戻る　クリックイベント
    Private Sub btn_Back_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Back.Click
        ' From step 1, or from any other value of frmNo, Back does nothing.
        Select Case frmNo '表示していたフレーム番号によって操作を決定

            Case 3 '現在3面目表示中の場合
                '３面目の時の戻るボタンクリック
                'フレーム２を表示
                frmNo = 2
                Panel1.Visible = False
                Panel2.Visible = True
                Panel3.Visible = False
                ' The Next caption is set back to "次へ" because step 3 renamed it to "実行".
                btn_Next.Visible = True
                btn_Next.Enabled = True
                btn_Next.Text = "次へ"
            Case 2

                '２面目の時の戻るボタンクリック
                'フレーム１を表示
                frmNo = 1
                Panel1.Visible = True
                Panel2.Visible = False
                Panel3.Visible = False
                ' Back stays enabled on step 1, where pressing it has no effect.
                btn_Back.Enabled = True

        End Select

    End Sub

#End Region

    'データグリッドの設定
    Private Function CreateDG_Zousyo() As Long

        Dim Tani As Double
        'Width値を巻数で割っておく幅
        Tani = DG_Zousyo.Width / 1000


        ' DataGridTableStyleのインスタンスを生成する
        tblStyle = New System.Windows.Forms.DataGridTableStyle
        tblStyle.PreferredRowHeight = 20
        tblStyle.RowHeadersVisible = True
        ' Rows and then columns are cleared, which empties tblDaityou completely. Data loaded
        ' earlier is lost, and columns must be added again before doWork can fill rows.
        tblDaityou.Clear()
        tblDaityou.Columns.Clear()
        tblStyle.AlternatingBackColor = Drawing.Color.AliceBlue
        tblStyle.GridLineColor = Drawing.Color.SlateGray

        'DataGridTableStyleをDataGridに設定する

        DG_Zousyo.TableStyles.Clear()
        ' The old styles are removed first, so the new tblStyle is the only style and
        ' TableStyles(0) below refers to it.
        DG_Zousyo.TableStyles.Add(tblStyle)

        'キャプションを非表示にする
        DG_Zousyo.CaptionVisible = False
        'サブアイテムがあるときの展開ボタンを非表示にする
        DG_Zousyo.ParentRowsVisible = False
        '行ヘッダーを非表示にする
        DG_Zousyo.TableStyles(0).RowHeaderWidth = 0
        'ソートしない
        DG_Zousyo.TableStyles(0).AllowSorting = False
        '行間を狭くする
        DG_Zousyo.PreferredRowHeight = 5
    End Function

End Class
