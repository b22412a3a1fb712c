Imports System.Data.SqlClient

Partial Public Class frm_zTorikomiw
    Inherits System.Windows.Forms.Form

    '接続文字列

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.chk_Midasi = New System.Windows.Forms.CheckBox
        Me.lbl_FileName = New System.Windows.Forms.Label
        Me.btn_Back = New System.Windows.Forms.Button
        Me.btn_Next = New System.Windows.Forms.Button
        Me.btn_Cancel = New System.Windows.Forms.Button
        Me.DG_Zousyo = New System.Windows.Forms.DataGrid
        Me.cmb_Koumoku = New System.Windows.Forms.ComboBox
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.list_Riyousya = New System.Windows.Forms.ListBox
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.chk_ketugou = New System.Windows.Forms.CheckBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.rb_NoUp = New System.Windows.Forms.RadioButton
        Me.rb_Up = New System.Windows.Forms.RadioButton
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.txt_Log = New System.Windows.Forms.RichTextBox
        Me.lbl_Torikomi = New System.Windows.Forms.Label
        Me.but_Path = New System.Windows.Forms.Button
        Me.lbl_Path = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.btn_Torikomi = New System.Windows.Forms.Button
        CType(Me.DG_Zousyo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.SuspendLayout()
        '
        'chk_Midasi
        '
        Me.chk_Midasi.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.chk_Midasi.Location = New System.Drawing.Point(480, 16)
        Me.chk_Midasi.Name = "chk_Midasi"
        Me.chk_Midasi.Size = New System.Drawing.Size(184, 16)
        Me.chk_Midasi.TabIndex = 1
        Me.chk_Midasi.Text = "1行目は取り込まない(見出し)"
        Me.chk_Midasi.Visible = False
        '
        'lbl_FileName
        '
        Me.lbl_FileName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl_FileName.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl_FileName.Location = New System.Drawing.Point(8, 40)
        Me.lbl_FileName.Name = "lbl_FileName"
        Me.lbl_FileName.Size = New System.Drawing.Size(656, 40)
        Me.lbl_FileName.TabIndex = 2
        Me.lbl_FileName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btn_Back
        '
        Me.btn_Back.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btn_Back.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btn_Back.Location = New System.Drawing.Point(352, 552)
        Me.btn_Back.Name = "btn_Back"
        Me.btn_Back.Size = New System.Drawing.Size(96, 32)
        Me.btn_Back.TabIndex = 3
        Me.btn_Back.Text = "戻る"
        '
        'btn_Next
        '
        Me.btn_Next.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btn_Next.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btn_Next.Location = New System.Drawing.Point(448, 552)
        Me.btn_Next.Name = "btn_Next"
        Me.btn_Next.Size = New System.Drawing.Size(96, 32)
        Me.btn_Next.TabIndex = 4
        Me.btn_Next.Text = "次へ"
        '
        'btn_Cancel
        '
        Me.btn_Cancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btn_Cancel.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btn_Cancel.Location = New System.Drawing.Point(584, 552)
        Me.btn_Cancel.Name = "btn_Cancel"
        Me.btn_Cancel.Size = New System.Drawing.Size(96, 32)
        Me.btn_Cancel.TabIndex = 5
        Me.btn_Cancel.Text = "終了"
        '
        'DG_Zousyo
        '
        Me.DG_Zousyo.BackgroundColor = System.Drawing.SystemColors.Control
        Me.DG_Zousyo.CaptionVisible = False
        Me.DG_Zousyo.DataMember = ""
        Me.DG_Zousyo.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.DG_Zousyo.Location = New System.Drawing.Point(8, 56)
        Me.DG_Zousyo.Name = "DG_Zousyo"
        Me.DG_Zousyo.ReadOnly = True
        Me.DG_Zousyo.Size = New System.Drawing.Size(656, 352)
        Me.DG_Zousyo.TabIndex = 7
        '
        'cmb_Koumoku
        '
        Me.cmb_Koumoku.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_Koumoku.Location = New System.Drawing.Point(72, 56)
        Me.cmb_Koumoku.Name = "cmb_Koumoku"
        Me.cmb_Koumoku.Size = New System.Drawing.Size(96, 20)
        Me.cmb_Koumoku.TabIndex = 8
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.list_Riyousya)
        Me.Panel1.Controls.Add(Me.chk_Midasi)
        Me.Panel1.Controls.Add(Me.lbl_FileName)
        Me.Panel1.Location = New System.Drawing.Point(8, 128)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(672, 416)
        Me.Panel1.TabIndex = 13
        '
        'list_Riyousya
        '
        Me.list_Riyousya.BackColor = System.Drawing.SystemColors.Window
        Me.list_Riyousya.ForeColor = System.Drawing.SystemColors.WindowFrame
        Me.list_Riyousya.HorizontalScrollbar = True
        Me.list_Riyousya.ItemHeight = 12
        Me.list_Riyousya.Location = New System.Drawing.Point(8, 252)
        Me.list_Riyousya.Name = "list_Riyousya"
        Me.list_Riyousya.Size = New System.Drawing.Size(222, 148)
        Me.list_Riyousya.TabIndex = 7
        Me.list_Riyousya.Visible = False
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.chk_ketugou)
        Me.Panel2.Controls.Add(Me.Label3)
        Me.Panel2.Controls.Add(Me.Label2)
        Me.Panel2.Controls.Add(Me.cmb_Koumoku)
        Me.Panel2.Controls.Add(Me.DG_Zousyo)
        Me.Panel2.Location = New System.Drawing.Point(8, 128)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(672, 416)
        Me.Panel2.TabIndex = 14
        '
        'chk_ketugou
        '
        Me.chk_ketugou.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.chk_ketugou.Location = New System.Drawing.Point(400, 24)
        Me.chk_ketugou.Name = "chk_ketugou"
        Me.chk_ketugou.Size = New System.Drawing.Size(184, 24)
        Me.chk_ketugou.TabIndex = 11
        Me.chk_ketugou.Text = "School PRO データ結合"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label3.Location = New System.Drawing.Point(8, 32)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(288, 24)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "[次へ]ﾎﾞﾀﾝをｸﾘｯｸすると取り込みﾃｽﾄを行います。"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label2.Location = New System.Drawing.Point(8, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(152, 24)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "項目名を設定してください。"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.rb_NoUp)
        Me.Panel3.Controls.Add(Me.rb_Up)
        Me.Panel3.Controls.Add(Me.Label6)
        Me.Panel3.Controls.Add(Me.Label5)
        Me.Panel3.Controls.Add(Me.txt_Log)
        Me.Panel3.Controls.Add(Me.lbl_Torikomi)
        Me.Panel3.Location = New System.Drawing.Point(8, 128)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(672, 416)
        Me.Panel3.TabIndex = 15
        '
        'rb_NoUp
        '
        Me.rb_NoUp.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.rb_NoUp.Location = New System.Drawing.Point(504, 384)
        Me.rb_NoUp.Name = "rb_NoUp"
        Me.rb_NoUp.Size = New System.Drawing.Size(80, 16)
        Me.rb_NoUp.TabIndex = 11
        Me.rb_NoUp.Text = "更新しない"
        '
        'rb_Up
        '
        Me.rb_Up.Checked = True
        Me.rb_Up.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.rb_Up.Location = New System.Drawing.Point(320, 384)
        Me.rb_Up.Name = "rb_Up"
        Me.rb_Up.Size = New System.Drawing.Size(168, 16)
        Me.rb_Up.TabIndex = 10
        Me.rb_Up.TabStop = True
        Me.rb_Up.Text = "該当する項目の内容を更新"
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label6.ForeColor = System.Drawing.Color.Red
        Me.Label6.Location = New System.Drawing.Point(8, 384)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(280, 24)
        Me.Label6.TabIndex = 9
        Me.Label6.Text = "＊ 登録番号が既存のデータと重複した場合"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label5.Location = New System.Drawing.Point(8, 16)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(192, 24)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "ﾃｷｽﾄ結果取り込みﾃｽﾄ:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txt_Log
        '
        Me.txt_Log.Cursor = System.Windows.Forms.Cursors.Default
        Me.txt_Log.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txt_Log.Location = New System.Drawing.Point(8, 72)
        Me.txt_Log.Name = "txt_Log"
        Me.txt_Log.ReadOnly = True
        Me.txt_Log.RightMargin = 25000
        Me.txt_Log.Size = New System.Drawing.Size(656, 304)
        Me.txt_Log.TabIndex = 7
        Me.txt_Log.Text = ""
        Me.txt_Log.WordWrap = False
        '
        'lbl_Torikomi
        '
        Me.lbl_Torikomi.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl_Torikomi.Location = New System.Drawing.Point(8, 40)
        Me.lbl_Torikomi.Name = "lbl_Torikomi"
        Me.lbl_Torikomi.Size = New System.Drawing.Size(648, 24)
        Me.lbl_Torikomi.TabIndex = 7
        Me.lbl_Torikomi.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'but_Path
        '
        Me.but_Path.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.but_Path.Location = New System.Drawing.Point(584, 88)
        Me.but_Path.Name = "but_Path"
        Me.but_Path.Size = New System.Drawing.Size(96, 32)
        Me.but_Path.TabIndex = 16
        Me.but_Path.Text = "参照"
        '
        'lbl_Path
        '
        Me.lbl_Path.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lbl_Path.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lbl_Path.Location = New System.Drawing.Point(8, 32)
        Me.lbl_Path.Name = "lbl_Path"
        Me.lbl_Path.Size = New System.Drawing.Size(672, 48)
        Me.lbl_Path.TabIndex = 17
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Red
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(240, 24)
        Me.Label1.TabIndex = 18
        Me.Label1.Text = "※取込み先パス"
        '
        'btn_Torikomi
        '
        Me.btn_Torikomi.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btn_Torikomi.Location = New System.Drawing.Point(224, 552)
        Me.btn_Torikomi.Name = "btn_Torikomi"
        Me.btn_Torikomi.Size = New System.Drawing.Size(96, 32)
        Me.btn_Torikomi.TabIndex = 19
        Me.btn_Torikomi.Text = "取込"
        '
        'frm_zTorikomiw
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(690, 597)
        Me.ControlBox = False
        Me.Controls.Add(Me.btn_Torikomi)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.lbl_Path)
        Me.Controls.Add(Me.but_Path)
        Me.Controls.Add(Me.btn_Cancel)
        Me.Controls.Add(Me.btn_Next)
        Me.Controls.Add(Me.btn_Back)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frm_zTorikomiw"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ﾃｷｽﾄ 取り込みｳｨｻﾞｰﾄﾞ"
        CType(Me.DG_Zousyo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' Connected is True when the server connection succeeds and False when it fails. Only on
    ''' success is the wizard built by zCreate. The path button is enabled only when the connection
    ''' fails.
    ''' </summary>
    Private Sub frm_zTorikomiw_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' cn only tests whether the server can be reached. It is opened and closed here, while the
        ' connection string is kept in Connection, which lives outside this method.
        Dim cn As New SqlConnection
        Dim Connected As Boolean
        Connected = True
        ' The label is cleared before the attempt, so the path label starts empty whether or not
        ' the connection succeeds.
        lbl_Path.Text = ""

        Try
            ' A failure while fetching the connection string is caught here too and shows the same
            ' message as a failed Open.
            Connection = MC.Str.GetServerConnection()
            cn.ConnectionString = Connection
            cn.Open()

        Catch exp As Exception
            MessageBox.Show("スクールプロデータベースに接続出来ません", "ｴﾗｰ", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Connected = False
        Finally

            ' If Open threw, the state is still Closed, so Close runs only on a connection that
            ' actually opened.
            If Not cn.State = ConnectionState.Closed Then
                cn.Close()
            End If
            ' zCreate runs inside Finally, after cn is closed. Anything it throws is not caught by
            ' the Catch above and leaves Load.
            If Connected = True Then
                zCreate()
                ' These lines still run after zCreate returns, including when the file dialog was
                ' cancelled and zCreate has already called Close.
                but_Path.Enabled = False
            Else
                but_Path.Enabled = True
            End If
        End Try

    End Sub


    ''' <summary>
    ''' The order of steps matters. CreateNo and frmNo come first, then the fixed combo list, then
    ''' the file dialog. The columns are built only after a file is chosen, and doWork runs only
    ''' once every column exists. The loop only adds to tblDaityou, tblStyle and DG_Zousyos; it
    ''' never creates them.
    ''' </summary>
    Private Sub zCreate()

        Dim int_len As Integer
        Dim i0 As Integer
        Dim i As Integer

        Dim ColName As String

        ' i0 indexes DG_Zousyos and i indexes tblDaityou.Columns. Both start at 1 and step
        ' together for each comma, so after 43 commas each is 44. i0 then ends at 45 after the
        ' extra step on the last character.
        i0 = 1
        i = 1
        ' The string holds "0". Each `ColName + 1` adds numerically and stores the result back as
        ' text, so the columns are named "0", "1", "2" and so on.
        ColName = 0

        CreateNo()
        frmNo = 1
        ' The wizard starts on page 1, so only Panel1 is shown and Back is disabled.
        CreateDG_Zousyo()

        btn_Back.Enabled = False
        Panel1.Visible = True
        Panel2.Visible = False
        Panel3.Visible = False
        '更新項目の設定
        cmb_Koumoku.Items.Add("")
        ' The empty first entry sits at index 0. "ISBN" is added twice, at index 1 and again near
        ' the end.
        cmb_Koumoku.Items.Add("ISBN")
        ' With the empty entry and both ISBN entries, the list holds 50 items at indexes 0 to 49,
        ' while the grid has 43 numbered columns.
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
        cmb_Koumoku.Items.Add("媒体種別CD")
        cmb_Koumoku.Items.Add("分類")
        cmb_Koumoku.Items.Add("請求番号")
        cmb_Koumoku.Items.Add("顛末")
        cmb_Koumoku.Items.Add("ISBN")
        cmb_Koumoku.Items.Add("背ラベル印刷済フラグ")


        dlgOpen.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        dlgOpen.Title = "取り込むファイルを選択してください"
        dlgOpen.Filter = "DAT形式(*.dat)|*.dat"
        'ダイアログを表示する
        If dlgOpen.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
            '閉じる
            Close()
            ' The form is closed before Me.Enabled is set to False, so a cancel never leaves it
            ' disabled.
            Return
        End If
        ' The form stays disabled through column building and doWork, and is enabled again only at
        ' the end of this method.
        Me.Enabled = False
        ' This shows the full path the dialog returned, in Panel1, the page shown first.
        lbl_FileName.Text = dlgOpen.FileName

        Dim sSheetName As String
        Dim t As Integer

        ' Only the commas in this string are used. Each one adds a column, and the text between
        ' commas never becomes a name or header. There are 43 commas, so the columns are "0" to
        ' "42". The trailing comma is what gives 任意項目 its column.
        sSheetName = "ISBN,登録番号,受入日,書名,書名かな,副書名,副書名かな,叢書名等,叢書名等かな,著者名,著者名かな,媒体種別,分類記号,図書記号,巻冊記号," & _
        "出版社,版年,頁数,判型,本体価格,TRCMARCNO,内容紹介,件名,財源,受入先,価格,保管場所,別置記号,備考,付記事項,注記,除籍フラグ,除籍年月日,除籍番号,除籍理由," & _
        "不明図書フラグ,不明日,不明理由,不明図書回数,帯出禁止フラグ,バーコード印刷済フラグ,背ラベル印刷済フラグ,任意項目,"

        int_len = Len(sSheetName)


        For t = 0 To int_len - 1

            ' Len counts characters, not bytes, so the Japanese text does not shift positions. Mid
            ' is 1-based, hence t + 1 for the 0-based t.
            If Mid(sSheetName, t + 1, 1) = "," Then
                ' Every numbered column is typed String.
                tblDaityou.Columns.Add(New DataColumn(ColName, Type.GetType("System.String")))

                ' The style slots used are 1 to 43, so DG_Zousyos must already hold index 43.
                ' Index 0 is never filled here.
                DG_Zousyos(i0) = New DataGridTextAlignColumn

                DG_Zousyos(i0).HeaderText = ""

                ' MappingName must equal the DataColumn name added above for the grid to bind this
                ' style to that column, which is why both use the same ColName value.
                DG_Zousyos(i0).MappingName = ColName

                ' At 120 pixels each, the 43 styled columns span 5160 pixels, far wider than the
                ' 656-pixel grid, so the grid scrolls sideways.
                DG_Zousyos(i0).Width = 120

                DG_Zousyos(i0).NullText = ""

                DG_Zousyos(i0).Alignment = HorizontalAlignment.Center

                DG_Zousyos(i0).TextAlign = HorizontalAlignment.Left

                DG_Zousyos(i0).TextBox.BackColor = DG_Zousyo.SelectionBackColor

                DG_Zousyos(i0).TextBox.ImeMode = System.Windows.Forms.ImeMode.Hiragana

                DG_Zousyos(i0).TextBox.Font = DG_Zousyo.Font

                tblStyle.GridColumnStyles.Add(DG_Zousyos(i0))

                ' Because i rises with every column added, i - 1 is always the column that was
                ' just added.
                tblDaityou.Columns(i - 1).Caption = ""

                i = i + 1

                i0 = i0 + 1

                ColName = ColName + 1
            Else

            End If

            ' This runs once, on the last character, and puts four named bookkeeping columns after
            ' the numbered ones.
            If t = int_len - 1 Then
                i0 = i0 + 1
                ' These four columns get no entry in DG_Zousyos or tblStyle, unlike the numbered
                ' ones, and are added after column "42".
                tblDaityou.Columns.Add(New DataColumn("図書書誌番号", Type.GetType("System.String")))
                tblDaityou.Columns.Add(New DataColumn("図書詳細書誌番号", Type.GetType("System.String")))
                tblDaityou.Columns.Add(New DataColumn("登録番号重複", Type.GetType("System.String")))
                tblDaityou.Columns.Add(New DataColumn("ISBN重複", Type.GetType("System.String")))
            End If

        Next

        ' The grid is bound only after doWork has run, so it first shows whatever doWork left in
        ' tblDaityou.
        doWork()
        '***** データグリッドへデータセットを表示する *****
        DG_Zousyo.DataSource = tblDaityou

        '使用可能にする
        Me.Enabled = True

    End Sub

End Class
