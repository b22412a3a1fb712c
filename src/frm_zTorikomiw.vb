' Holds the controls and per-instance state of a Windows Forms dialog that imports data. It covers
' Excel interop, SQL Server client objects and a Jet OLE DB database path. The constructor builds
' the controls, and Dispose releases the designer component container. Every field initializer
' runs when the form is instantiated, before the constructor body calls InitializeComponent. So
' the data table, the dialogs, the SQL objects and the database path exist before any control
' does.
Imports Microsoft.Office.Interop
Imports System.Threading
Imports System.Data.SqlClient
Imports MaskedBox

Partial Public Class frm_zTorikomiw
    Inherits System.Windows.Forms.Form

#Region " Windows フォーム デザイナで生成されたコード "

    ''' <summary>
    ''' InitializeComponent must run before any WithEvents control field is read, because those
    ''' fields stay Nothing until it assigns them.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        InitializeComponent()

        '初期化処理は InitializeComponent() 呼び出しの後で追加します。

    End Sub

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The component container is released only when disposing is True, meaning an explicit
        ' Dispose call rather than finalization. MyBase.Dispose still runs in both cases so the
        ' base form can clean up.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' tblDaityou is created by its own field initializer, so it exists before InitializeComponent
    ''' runs. The control fields below stay Nothing until InitializeComponent assigns them.
    ''' </summary>
    Friend WithEvents tblDaityou As New System.Data.DataTable
    Friend WithEvents btn_Back As System.Windows.Forms.Button
    Friend WithEvents btn_Next As System.Windows.Forms.Button
    Friend WithEvents btn_Cancel As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents lbl_Torikomi As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents chk_Midasi As System.Windows.Forms.CheckBox
    Friend WithEvents list_Riyousya As System.Windows.Forms.ListBox
    Friend WithEvents cmb_Koumoku As System.Windows.Forms.ComboBox
    Friend WithEvents chk_ketugou As System.Windows.Forms.CheckBox
    Friend WithEvents lbl_FileName As System.Windows.Forms.Label
    Friend WithEvents txt_Log As System.Windows.Forms.RichTextBox
    Friend WithEvents rb_Up As System.Windows.Forms.RadioButton
    Friend WithEvents rb_NoUp As System.Windows.Forms.RadioButton
    Friend WithEvents DG_Zousyo As System.Windows.Forms.DataGrid
    Friend WithEvents lbl_Path As System.Windows.Forms.Label
    Friend WithEvents but_Path As System.Windows.Forms.Button
    Friend WithEvents btn_Torikomi As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label

#End Region

#Region " Windows フォーム デザイナで必要です。 "

    Public OwnerFormName As String = ""
    Private Connection As String = ""
    Private wRecCNT As Long
    Private frmNo As Integer = 0
    Private grid As System.Windows.Forms.DataGrid
    Private tblStyle As System.Windows.Forms.DataGridTableStyle
    Private ZousyoStart As Integer = 0 'Excel上の開始位置（必要？）
    Private ZousyoEnd As Integer = 0 'Excel上の終了位置（必要？）
    Private ZousyoNoStart As Double = 0 '図書受入台帳の受入区分の数字最初
    Private ZousyoNoEnd As Double = 0 '図書受入台帳の受入区分の数字最終
    ''' <summary>
    ''' Each col_ index starts at -1, which lies outside any zero-based column position. A field
    ''' still at -1 can therefore be told apart from one that has been assigned a real column.
    ''' </summary>
    Private col_ISBN As Integer = -1 'ISBN
    Private col_登録番号 As Integer = -1
    Private col_受入日 As Integer = -1
    Private col_書名 As Integer = -1
    Private col_書名かな As Integer = -1
    Private col_副書名 As Integer = -1
    Private col_副書名かな As Integer = -1
    Private col_叢書名等 As Integer = -1
    Private col_叢書名等かな As Integer = -1
    Private col_著者名 As Integer = -1
    Private col_著者名かな As Integer = -1
    Private col_媒体種別 As Integer = -1
    Private col_分類記号 As Integer = -1
    Private col_図書記号 As Integer = -1
    Private col_巻冊記号 As Integer = -1
    Private col_出版社 As Integer = -1
    Private col_版年 As Integer = -1
    Private col_頁数 As Integer = -1
    Private col_判型 As Integer = -1
    Private col_本体価格 As Integer = -1
    Private col_TRCMARCNO As Integer = -1
    Private col_内容紹介 As Integer = -1
    Private col_件名 As Integer = -1
    Private col_財源 As Integer = -1
    Private col_受入先 As Integer = -1
    Private col_価格 As Integer = -1
    Private col_保管場所 As Integer = -1
    Private col_別置記号 As Integer = -1
    Private col_備考 As Integer = -1
    Private col_付記事項 As Integer = -1
    Private col_注記 As Integer = -1
    Private col_除籍フラグ As Integer = -1
    Private col_除籍年月日 As Integer = -1
    Private col_除籍番号 As Integer = -1
    Private col_除籍理由 As Integer = -1
    Private col_不明図書フラグ As Integer = -1
    Private col_不明日 As Integer = -1
    Private col_不明理由 As Integer = -1
    Private col_不明図書回数 As Integer = -1
    Private col_帯出禁止フラグ As Integer = -1
    Private col_バーコード印刷済フラグ As Integer = -1
    Private col_背ラベル印刷済フラグ As Integer = -1
    Private col_任意項目 As Integer = -1

    ''' <summary>
    ''' The wait dialog, SQL connection, SQL command and (below) the file dialog are created once
    ''' per form instance. They are reused rather than created per operation.
    ''' </summary>
    Private waitDlg As WaitDialog = New WaitDialog
    Private Midasi As String = ""
    Private newRow1 As DataRow        ' 追加用レコード
    Private oConn As New SqlClient.SqlConnection
    Private oCommand As New SqlClient.SqlCommand
    ''' <summary>
    ''' The reader starts as Nothing, so code must assign it before reading rows through it.
    ''' </summary>
    Private oDataReader As SqlDataReader = Nothing
    Private Row_No As Integer = 0
    Private Column_No As Integer = 0
    Private MaxID As Integer = 0
    ''' <summary>
    ''' An upper bound of 70 gives 71 slots, indices 0 through 70. Each slot starts as Nothing until
    ''' a column object is stored in it.
    ''' </summary>
    Private DG_Zousyos(70) As DataGridTextAlignColumn 'すべてのカラム分を用意(2010.5.14)
    Private objThread As Threading.Thread

    Private dlgOpen As New OpenFileDialog()

    ''' <summary>
    ''' The path is fixed when the form instance is created, from the executable's folder. For
    ''' example, a StartupPath of \App yields \App\Database\Sp_dbv50.mdb.
    ''' </summary>
    Private SeverPath As String = Application.StartupPath & "\Database\Sp_dbv50.mdb"
    ''' <summary>
    ''' The string stops at "Data Source=", so it is not a complete connection string until a
    ''' database path such as SeverPath is appended.
    ''' </summary>
    Private SvrConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source="

    Private cCount As Integer = 0
    Private iCount As Integer = 0

#End Region

End Class
