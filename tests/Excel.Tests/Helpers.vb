' Test helpers: the SQL Server stand-in for the run, the program's UI thread, and a user who answers
' the wizard's modal windows (message boxes, file dialogs, the wait dialog).
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts stubs/SqlServer on a fresh data folder with the program's schema.</summary>
Public Class Server
    Implements IDisposable

    ''' <summary>
    ''' Shared temp folder for the server's data; CatalogAway and the tests put files here too, and
    ''' Dispose deletes it. The process id keeps two runs on one machine apart.
    ''' </summary>
    Public Shared ReadOnly DataDir As String = Path.Combine(Path.GetTempPath(), "excel-tests-" & Process.GetCurrentProcess().Id)
    Private ReadOnly stand_in As Process

    Public Sub New()
        ' The wizard writes its logs to the desktop folder, which may be missing on a headless
        ' host; CreateDirectory does nothing when it exists.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        ' BaseDirectory ends in a slash, and GetDirectoryName of "a/b/" is "a/b", so without
        ' TrimEnd the walk would never climb. Some ancestor must hold "stubs".
        While Not Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        End While
        Dim exe As String = Path.Combine(root, "stubs/SqlServer/bin/Debug/net48/SqlServer.exe")
        Dim schema As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database/Sp_dbv50sql.sql")
        ' Each argument is quoted so paths with spaces stay whole; shell execute must be off for
        ' standard output to be redirected.
        stand_in = Process.Start(New ProcessStartInfo("mono", """" & exe & """ """ & DataDir & """ """ & schema & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Waits for the server's first output line, so tests do not connect while it is still
        ' starting.
        stand_in.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Killed first, since the running process may still hold its catalog file in the folder
        ' that is deleted next.
        stand_in.Kill()
        Directory.Delete(DataDir, True)
    End Sub
End Class

''' <summary>
''' xUnit shares one Server across every class in the "wizard" collection and disposes it after the
''' last. With parallelization off, these tests run one at a time over one database, one desktop and
''' one Application.OpenForms.
''' </summary>
<CollectionDefinition("wizard")>
Public Class WizardCollection
    Implements ICollectionFixture(Of Server)
End Class

''' <summary>The database as the program sees it, through SqlClient and the program's own connection string.</summary>
Public Module Db
    Public Function Query(ByVal sql As String) As DataTable
        Using cn As New SqlClient.SqlConnection(MC.Str.GetServerConnection()), da As New SqlClient.SqlDataAdapter(sql, cn)
            Dim t As New DataTable
            da.Fill(t)
            Return t
        End Using
    End Function

    ''' <summary>
    ''' No transaction: if a statement throws, earlier ones stay applied and later ones never run.
    ''' </summary>
    Public Sub Exec(ParamArray statements() As String)
        Using cn As New SqlClient.SqlConnection(MC.Str.GetServerConnection())
            cn.Open()
            For Each sql As String In statements
                Using cmd As New SqlClient.SqlCommand(sql, cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>Empty book tables; Ｔ＿基本情報 as the schema makes it.</summary>
    Public Sub Reset()
        ' Called from WizardTests' constructor, so each wizard test starts with no books and
        ' numbering from 1 with no upper end.
        Exec("DELETE FROM Ｔ＿図書", "DELETE FROM Ｔ＿図書詳細", "UPDATE Ｔ＿基本情報 SET 蔵書スタート番号=1, 蔵書エンド番号=NULL, CD有無=0, Cute_CD=0")
    End Sub

    ''' <summary>Takes the catalog Sp_dbv50sql out of the server's folder to the given file until disposed.</summary>
    Public Function Moved(ByVal target As String) As IDisposable
        ' The move happens when the object is built, so the catalog is away for exactly the
        ' caller's Using block, and Dispose runs even if the block throws.
        Return New CatalogAway(target)
    End Function

    Private Class CatalogAway
        Implements IDisposable
        Private ReadOnly catalog As String = Path.Combine(Server.DataDir, "Sp_dbv50sql.db")
        Private ReadOnly target As String
        Public Sub New(ByVal target As String)
            Me.target = target
            ' Pooled connections are dropped so none opened before the move is reused across it.
            ' File.Move throws if the target already exists.
            SqlClient.SqlConnection.ClearAllPools()
            File.Move(catalog, target)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            SqlClient.SqlConnection.ClearAllPools()
            File.Move(target, catalog)
        End Sub
    End Class
End Module

''' <summary>Runs a test's body on its own UI thread; answers the modal windows it opens, in order.</summary>
Public Class User
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' FIFO of answers; the head is dequeued only when a form accepts it by returning True.
    ''' </summary>
    Private ReadOnly pending As New Queue(Of Func(Of Form, Boolean))
    ''' <summary>
    ''' HashSet.Add returns False on a repeat, so a box that stays open over many ticks is recorded
    ''' once.
    ''' </summary>
    Private ReadOnly seen As New HashSet(Of Form)
    ''' <summary>
    ''' The timer ticks through the thread's message loop, which modal dialogs keep pumping, so it
    ''' can answer them while they block the test body.
    ''' </summary>
    Private WithEvents Ticker As Timer

    ''' <summary>
    ''' Dialogs need an STA thread. The body's exception is rethrown on the caller with its stack
    ''' kept; a background thread cannot keep the process alive after the timeout.
    ''' </summary>
    Public Shared Sub Run(ByVal body As Action(Of User))
        Dim failure As Exception = Nothing
        Dim t As New Threading.Thread(Sub()
                                          Dim u As New User
                                          Try
                                              body(u)
                                          Catch ex As Exception
                                              failure = ex
                                          End Try
                                          ' Stopped first so no tick touches a disposed form. The
                                          ' snapshot is needed because disposing removes forms
                                          ' from OpenForms, and leaving none open lets the next
                                          ' test start clean.
                                          u.Ticker.Stop()
                                          For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                              f.Dispose()
                                          Next
                                      End Sub) With {.IsBackground = True}
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        If Not t.Join(TimeSpan.FromMinutes(3)) Then Throw New TimeoutException("The UI thread did not finish.")
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    Private Sub New()
        Ticker = New Timer With {.Interval = 50}
        Ticker.Start()
    End Sub

    ''' <summary>The next modal windows get these answers.</summary>
    Public Sub Answers(ParamArray answers() As Func(Of Form, Boolean))
        For Each a As Func(Of Form, Boolean) In answers
            pending.Enqueue(a)
        Next
    End Sub

    Public ReadOnly Property Unanswered As Integer
        Get
            Return pending.Count
        End Get
    End Property

    ''' <summary>
    ''' Each tick skips the wizard and hidden forms and records message boxes. With nothing queued,
    ''' the first remaining form gets OK, else Cancel, and the tick ends, so an unexpected dialog
    ''' closes instead of hanging the run; a WaitDialog is left running. Otherwise the head answer
    ''' is tried on each form in turn, and at most one answer is used per tick.
    ''' </summary>
    Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If TypeOf f Is frm_zTorikomiw OrElse Not f.Visible Then Continue For
            If f.GetType().Name = "MessageBoxForm" AndAlso seen.Add(f) Then
                Messages.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
            End If
            If pending.Count = 0 Then
                If Not TypeOf f Is WaitDialog AndAlso Not Press(f, "OK") Then Press(f, "Cancel")
                Return
            End If
            ' An answer that does not fit this form, such as Pick on a message box, returns False
            ' and waits for the next form or tick.
            If pending.Peek()(f) Then
                pending.Dequeue()
                Return
            End If
        Next
    End Sub

    Public Shared ReadOnly Ok As Func(Of Form, Boolean) = Function(f) Press(f, "OK")
    Public Shared ReadOnly Cancel As Func(Of Form, Boolean) = Function(f) Press(f, "Cancel")
    ''' <summary>
    ''' Accepts only a WaitDialog, so queued after a Pick it waits for the wait dialog of the
    ''' reading.
    ''' </summary>
    Public Shared ReadOnly Abort As Func(Of Form, Boolean) = Function(f) TypeOf f Is WaitDialog AndAlso Press(f, "中止")

    ''' <summary>Types the file's full path into the file dialog and presses Open.</summary>
    Public Shared Function Pick(ByVal file As String) As Func(Of Form, Boolean)
        Return Function(f)
                   ' The first editable combo is the file dialog's name box; DropDownList combos
                   ' such as the type list are skipped, and a form with none, such as a message
                   ' box, leaves the answer queued.
                   Dim name As ComboBox = Controls(f).OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                   If name Is Nothing Then Return False
                   name.Text = Path.GetFullPath(file)
                   Return Press(f, "Open")
               End Function
    End Function

    Public Shared Function Press(ByVal f As Control, ByVal text As String) As Boolean
        ' "&" is stripped so "&OK" matches "OK"; the first visible match in depth-first order is
        ' clicked.
        Dim b As Button = Controls(f).OfType(Of Button).FirstOrDefault(Function(c) c.Visible AndAlso c.Text.Replace("&", "") = text)
        If b Is Nothing Then Return False
        b.PerformClick()
        Return True
    End Function

    Private Shared Function Controls(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    ''' <summary>What a user's click, or other input, raises on a control: its protected On… method.</summary>
    Public Shared Sub Raise(ByVal target As Control, ByVal method As String, ByVal e As EventArgs)
        ' The method is chosen by name and by e's runtime type, e.g. OnMouseDown for a
        ' MouseEventArgs. It runs the control's own handling and raises its event, so the form's
        ' handlers run as for real input, and a CheckBox's OnClick also toggles Checked.
        target.GetType().GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(target, {e})
    End Sub
End Class
