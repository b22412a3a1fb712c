''' <summary>
''' 処理中に表示する待機ダイアログ。PerformStep で進捗を進め、[中止] を押すと IsAborting が True になる。
''' </summary>
Public Class WaitDialog
    Inherits System.Windows.Forms.Form

    Friend WithEvents prg_Step As System.Windows.Forms.ProgressBar
    Friend WithEvents btn_Abort As System.Windows.Forms.Button
    ''' <summary>
    ''' Set only by the abort button's click and cleared only by Show.
    ''' </summary>
    Private Aborting As Boolean = False

    Public Sub New()
        MyBase.New()
        Me.prg_Step = New System.Windows.Forms.ProgressBar
        Me.btn_Abort = New System.Windows.Forms.Button
        Me.prg_Step.Location = New System.Drawing.Point(12, 12)
        Me.prg_Step.Size = New System.Drawing.Size(296, 20)
        ' With Step 1, the bar fills after 30000 calls to PerformStep.
        Me.prg_Step.Maximum = 30000
        Me.prg_Step.Step = 1
        Me.btn_Abort.Location = New System.Drawing.Point(120, 44)
        Me.btn_Abort.Size = New System.Drawing.Size(80, 24)
        Me.btn_Abort.Text = "中止"
        Me.ClientSize = New System.Drawing.Size(320, 80)
        Me.Controls.Add(Me.prg_Step)
        Me.Controls.Add(Me.btn_Abort)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        ' No close box is shown; the abort button only sets the flag and does not close the form.
        Me.ControlBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "処理中です・・・"
    End Sub

    ''' <summary>
    ''' Callers poll this between steps, since a click only records the request.
    ''' </summary>
    Public ReadOnly Property IsAborting() As Boolean
        Get
            Return Aborting
        End Get
    End Property

    Public Sub PerformStep()
        ' At Maximum the bar restarts from Minimum, so it cycles instead of staying full; at 30000
        ' it goes to 0, then steps to 1.
        If prg_Step.Value >= prg_Step.Maximum Then prg_Step.Value = prg_Step.Minimum
        prg_Step.PerformStep()
    End Sub

    ''' <summary>
    ''' Shadows Form.Show, so this reset runs only when called through a WaitDialog reference; it
    ''' clears the abort flag and the bar.
    ''' </summary>
    Public Shadows Sub Show()
        Aborting = False
        prg_Step.Value = prg_Step.Minimum
        MyBase.Show()
    End Sub

    Private Sub btn_Abort_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Abort.Click
        Aborting = True
    End Sub

End Class
