' Stand-in for Microsoft SQL Server Express ((local)\SQLEXPRESS), which can't be had here. It is not
' SQL Server: it answers the instance lookup on UDP 127.0.0.1:1434 and the part of TDS that the
' unchanged SqlClient uses on 127.0.0.1:1433 (prelogin without encryption, login, SQL batches,
' sp_executesql with NVARCHAR parameters, result sets, row counts and errors), and hands the SQL on
' to SQLite: one file <catalog>.db per catalog in the folder named on the command line. Names compare
' width-insensitively, as under the product's Japanese collation (T＿図書 = Ｔ＿図書).
' Usage: mono SqlServer.exe DATA_FOLDER [SCHEMA_FILE]
'        SCHEMA_FILE makes the catalog Sp_dbv50sql from its T-SQL when the folder has none.
Module SqlServer
    Private DataDir As String
    Private ReadOnly Collation As Byte() = {&H11, &H4, &HD0, 0, 0} 'Japanese_CI_AS

    Sub Main(ByVal args() As String)
        DataDir = Path.GetFullPath(args(0))
        Directory.CreateDirectory(DataDir)
        If args.Length > 1 AndAlso FindCatalog("Sp_dbv50sql") Is Nothing Then
            Using db As New SqliteConnection("Data Source=" & Path.Combine(DataDir, "Sp_dbv50sql.db"))
                db.Open()
                Using cmd As New SqliteCommand(Normalize(File.ReadAllText(args(1))), db)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End If
        Dim browser As New Threading.Thread(AddressOf AnswerBrowser) With {.IsBackground = True}
        browser.Start()
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:1433, data in " & DataDir)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            session.Start()
        Loop
    End Sub

    ' SQL Server Browser: tells the client the TCP port of the instance.
    Private Sub AnswerBrowser()
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        Do
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim request As Byte() = udp.Receive(from)
            ' Requests of types 2, 3 and 4 all get the same reply naming SQLEXPRESS on TCP 1433,
            ' whatever instance a type 4 request asks for. SQL Server Browser answers a named
            ' request only for an instance that exists.
            If request.Length > 0 AndAlso request(0) >= 2 AndAlso request(0) <= 4 Then
                Dim text As Byte() = Encoding.ASCII.GetBytes("ServerName;" & Environment.MachineName & ";InstanceName;SQLEXPRESS;IsClustered;No;Version;15.0.2000.5;tcp;1433;;")
                Dim reply(text.Length + 2) As Byte
                reply(0) = 5
                reply(1) = CByte(text.Length And 255)
                reply(2) = CByte(text.Length >> 8)
                text.CopyTo(reply, 3)
                udp.Send(reply, reply.Length, from)
            End If
        Loop
    End Sub

    Private Function FindCatalog(ByVal name As String) As String
        For Each f As String In Directory.GetFiles(DataDir, "*.db")
            If String.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase) Then Return f
        Next
        Return Nothing
    End Function

    Private Sub Serve(ByVal client As TcpClient)
        Dim s As NetworkStream = client.GetStream()
        Dim db As SqliteConnection = Nothing
        Dim packetSize As Integer = 4096
        Try
            Do
                Dim type As Integer
                Dim message As Byte() = ReadMessage(s, type)
                If message Is Nothing Then Exit Do
                Dim reply As New MemoryStream
                Select Case type
                    Case &H12
                        PreLogin(reply)
                    Case &H10
                        db = Login(message, reply, packetSize)
                    Case 1
                        Dim skip As Integer = BitConverter.ToInt32(message, 0)
                        Run(db, Encoding.Unicode.GetString(message, skip, message.Length - skip), New List(Of KeyValuePair(Of String, Object)), reply, False)
                    Case 3
                        Rpc(db, message, reply)
                    Case 6
                        Done(reply, &HFD, &H20, 0, 0)
                    Case Else
                        Exit Do
                End Select
                Send(s, reply.ToArray(), packetSize)
            Loop
        Catch ex As IOException
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    Private Function ReadMessage(ByVal s As Stream, ByRef type As Integer) As Byte()
        Dim body As New MemoryStream
        Do
            Dim header As Byte() = ReadExactly(s, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim part As Byte() = ReadExactly(s, header(2) * 256 + header(3) - 8)
            If part Is Nothing Then Return Nothing
            body.Write(part, 0, part.Length)
            If (header(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal s As Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = s.Read(buffer, got, count - got)
            If n <= 0 Then Return Nothing
            got += n
        End While
        Return buffer
    End Function

    Private Sub Send(ByVal s As Stream, ByVal data As Byte(), ByVal packetSize As Integer)
        Dim offset As Integer = 0
        Dim id As Integer = 1
        Do
            Dim n As Integer = Math.Min(packetSize - 8, data.Length - offset)
            Dim last As Boolean = offset + n >= data.Length
            Dim header As Byte() = New Byte() {4, If(last, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(id And 255), 0}
            s.Write(header, 0, 8)
            s.Write(data, offset, n)
            offset += n
            id += 1
            If last Then Exit Do
        Loop
    End Sub

    Private Sub PreLogin(ByVal w As MemoryStream)
        'VERSION, ENCRYPTION (not supported), INSTOPT (instance matches), THREADID, MARS (off)
        Dim options As Byte()() = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            w.WriteByte(CByte(i))
            WriteBigEndian(w, offset)
            WriteBigEndian(w, options(i).Length)
            offset += options(i).Length
        Next
        w.WriteByte(255)
        For Each o As Byte() In options
            w.Write(o, 0, o.Length)
        Next
    End Sub

    Private Function Login(ByVal m As Byte(), ByVal w As MemoryStream, ByRef packetSize As Integer) As SqliteConnection
        ' The user name and password in the login are never read, so any login succeeds once the
        ' catalog file opens. SQL Server checks them and answers a bad login with error 18456.
        If BitConverter.ToInt32(m, 8) >= 512 Then packetSize = BitConverter.ToInt32(m, 8)
        Dim catalog As String = LoginField(m, 68)
        Dim attach As String = LoginField(m, 82)
        Dim file As String = If(attach <> "", attach, FindCatalog(catalog))
        Dim db As SqliteConnection = Nothing
        Try
            If file Is Nothing OrElse Not IO.File.Exists(file) Then Throw New FileNotFoundException(catalog)
            db = New SqliteConnection("Data Source=" & file)
            db.Open()
            Using cmd As New SqliteCommand("SELECT count(*) FROM sqlite_master; ATTACH ':memory:' AS sys; CREATE TABLE sys.databases(name TEXT)", db)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            If db IsNot Nothing Then db.Dispose()
            ErrorToken(w, 4060, "Cannot open database """ & If(attach <> "", attach, catalog) & """ requested by the login. The login failed.")
            Done(w, &HFD, 2, 0, 0)
            Return Nothing
        End Try
        If catalog = "" Then catalog = Path.GetFileNameWithoutExtension(file)
        EnvChange(w, 1, catalog, "master")
        w.WriteByte(&HE3)
        WriteUShort(w, 8)
        w.WriteByte(7)
        w.WriteByte(5)
        w.Write(Collation, 0, 5)
        w.WriteByte(0)
        Dim product As String = "Microsoft SQL Server"
        w.WriteByte(&HAD)
        WriteUShort(w, 10 + product.Length * 2)
        w.WriteByte(1)
        w.Write(New Byte() {&H74, 0, 0, 4}, 0, 4)
        WriteBVarChar(w, product)
        w.Write(New Byte() {15, 0, 7, 208}, 0, 4)
        EnvChange(w, 4, packetSize.ToString(), "4096")
        Done(w, &HFD, 0, 0, 0)
        Return db
    End Function

    Private Function LoginField(ByVal m As Byte(), ByVal position As Integer) As String
        Return Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, position), BitConverter.ToUInt16(m, position + 2) * 2)
    End Function

    ' Only sp_executesql is served: @stmt, @params, then the NVARCHAR parameters.
    Private Sub Rpc(ByVal db As SqliteConnection, ByVal m As Byte(), ByVal w As MemoryStream)
        Dim p As Integer = BitConverter.ToInt32(m, 0)
        Dim nameLength As Integer = BitConverter.ToUInt16(m, p)
        p += 2
        Dim proc As String
        If nameLength = &HFFFF Then
            proc = If(BitConverter.ToUInt16(m, p) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(m, p))
            p += 2
        Else
            proc = Encoding.Unicode.GetString(m, p, nameLength * 2)
            p += nameLength * 2
        End If
        p += 2
        Dim values As New List(Of KeyValuePair(Of String, Object))
        Try
            If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("Could not find stored procedure '" & proc & "'.")
            While p < m.Length
                Dim name As String = Encoding.Unicode.GetString(m, p + 1, m(p) * 2)
                p += m(p) * 2 + 2
                If m(p) <> &HE7 Then Throw New NotSupportedException("Parameter " & name & ": only NVARCHAR is served.")
                Dim length As Integer = BitConverter.ToUInt16(m, p + 8)
                p += 10
                If length = &HFFFF Then
                    values.Add(New KeyValuePair(Of String, Object)(name, DBNull.Value))
                Else
                    values.Add(New KeyValuePair(Of String, Object)(name, Encoding.Unicode.GetString(m, p, length)))
                    p += length
                End If
            End While
        Catch ex As Exception
            ErrorToken(w, 2812, ex.Message)
            Done(w, &HFE, 2, 0, 0)
            Return
        End Try
        ' @params, the second value, is dropped unread, and every remaining parameter binds by
        ' name as text or null. SQL Server uses the @params declaration to type and check each
        ' one.
        Run(db, CStr(values(0).Value), values.GetRange(2, values.Count - 2), w, True)
    End Sub

    Private Sub Run(ByVal db As SqliteConnection, ByVal sql As String, ByVal parameters As List(Of KeyValuePair(Of String, Object)), ByVal w As MemoryStream, ByVal isRpc As Boolean)
        Dim count As Long = 0
        Dim result As New MemoryStream
        Try
            If db Is Nothing Then Throw New InvalidOperationException("No database is open.")
            sql = Normalize(sql)
            ' sys.databases here has one column, name, refilled from the .db files before any
            ' statement that mentions it. SQL Server's view has many more columns.
            If sql.IndexOf("sys.databases", StringComparison.OrdinalIgnoreCase) >= 0 Then ListCatalogs(db)
            Using cmd As New SqliteCommand(sql, db)
                For Each kv As KeyValuePair(Of String, Object) In parameters
                    cmd.Parameters.AddWithValue(kv.Key, kv.Value)
                Next
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    If r.FieldCount > 0 Then
                        Dim rows As New List(Of Object())
                        While r.Read()
                            Dim row(r.FieldCount - 1) As Object
                            For i As Integer = 0 To r.FieldCount - 1
                                row(i) = RawValue(r, i)
                            Next
                            rows.Add(row)
                        End While
                        WriteResult(result, r, rows)
                        count = rows.Count
                    Else
                        r.Close()
                        count = Math.Max(r.RecordsAffected, 0)
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, whatever its cause, is reported as error 50000 at severity 16, where
            ' SQL Server would send the specific error number.
            ErrorToken(w, 50000, ex.Message)
            Done(w, If(isRpc, &HFE, &HFD), 2, 0, 0)
            Return
        End Try
        result.WriteTo(w)
        If isRpc Then
            Done(w, &HFF, &H11, &HC1, count)
            w.WriteByte(&H79)
            w.Write(BitConverter.GetBytes(0), 0, 4)
            Done(w, &HFE, 0, &HE0, 0)
        Else
            Done(w, &HFD, &H10, &HC1, count)
        End If
    End Sub

    ' The value as SQLite stores it (integer, real or text), whatever the column's declared type.
    Private Function RawValue(ByVal r As SqliteDataReader, ByVal i As Integer) As Object
        If r.IsDBNull(i) Then Return DBNull.Value
        Dim value As Object
        Try
            value = r.GetValue(i)
        Catch ex As FormatException
            Return r.GetString(i)
        End Try
        If TypeOf value Is Long OrElse TypeOf value Is Integer OrElse TypeOf value Is Double OrElse TypeOf value Is String Then Return value
        If TypeOf value Is Boolean Then Return If(CBool(value), 1L, 0L)
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function

    ' A column is INT when all its values are whole numbers, FLOAT when they are numbers, else NVARCHAR.
    Private Sub WriteResult(ByVal w As MemoryStream, ByVal r As SqliteDataReader, ByVal rows As List(Of Object()))
        ' For example, a TEXT column whose rows all hold digits is sent as INT, and a column of an
        ' empty result is INT. SQL Server sends each column's declared type whatever its values.
        Dim kinds(r.FieldCount - 1) As Char
        w.WriteByte(&H81)
        WriteUShort(w, r.FieldCount)
        For i As Integer = 0 To r.FieldCount - 1
            kinds(i) = "i"c
            For Each row As Object() In rows
                If TypeOf row(i) Is String Then
                    kinds(i) = "s"c
                ElseIf TypeOf row(i) Is Double AndAlso kinds(i) = "i"c Then
                    kinds(i) = "f"c
                End If
            Next
            w.Write(BitConverter.GetBytes(0), 0, 4)
            WriteUShort(w, 1)
            Select Case kinds(i)
                Case "i"c
                    w.WriteByte(&H26)
                    w.WriteByte(8)
                Case "f"c
                    w.WriteByte(&H6D)
                    w.WriteByte(8)
                Case Else
                    w.WriteByte(&HE7)
                    WriteUShort(w, 8000)
                    w.Write(Collation, 0, 5)
            End Select
            WriteBVarChar(w, r.GetName(i))
        Next
        For Each row As Object() In rows
            w.WriteByte(&HD1)
            For i As Integer = 0 To row.Length - 1
                If row(i) Is DBNull.Value Then
                    If kinds(i) = "s"c Then WriteUShort(w, &HFFFF) Else w.WriteByte(0)
                ElseIf kinds(i) = "i"c Then
                    w.WriteByte(8)
                    w.Write(BitConverter.GetBytes(Convert.ToInt64(row(i))), 0, 8)
                ElseIf kinds(i) = "f"c Then
                    w.WriteByte(8)
                    w.Write(BitConverter.GetBytes(Convert.ToDouble(row(i))), 0, 8)
                Else
                    Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(row(i), Globalization.CultureInfo.InvariantCulture))
                    ' Text longer than 8000 bytes (4000 characters) is cut short, unlike SQL
                    ' Server, which sends long NVARCHAR(MAX) values whole.
                    WriteUShort(w, Math.Min(text.Length, 8000))
                    w.Write(text, 0, Math.Min(text.Length, 8000))
                End If
            Next
        Next
    End Sub

    ' sys.databases: the catalogs of the data folder.
    Private Sub ListCatalogs(ByVal db As SqliteConnection)
        Using cmd As New SqliteCommand("DELETE FROM sys.databases", db)
            cmd.ExecuteNonQuery()
            cmd.CommandText = "INSERT INTO sys.databases(name) VALUES(@name)"
            For Each f As String In Directory.GetFiles(DataDir, "*.db")
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@name", Path.GetFileNameWithoutExtension(f))
                cmd.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ' Full-width letters, digits and signs outside string literals become their half-width forms.
    Private Function Normalize(ByVal sql As String) As String
        Dim b As New StringBuilder(sql.Length)
        Dim quoted As Boolean = False
        For Each c As Char In sql
            If c = "'"c Then quoted = Not quoted
            If Not quoted AndAlso AscW(c) >= &HFF01 AndAlso AscW(c) <= &HFF5E Then c = ChrW(AscW(c) - &HFEE0)
            b.Append(c)
        Next
        Return b.ToString()
    End Function

    Private Sub ErrorToken(ByVal w As MemoryStream, ByVal number As Integer, ByVal text As String)
        Dim server As String = Environment.MachineName & "\SQLEXPRESS"
        w.WriteByte(&HAA)
        WriteUShort(w, 4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + 4)
        w.Write(BitConverter.GetBytes(number), 0, 4)
        w.WriteByte(1)
        w.WriteByte(16)
        WriteUShort(w, text.Length)
        w.Write(Encoding.Unicode.GetBytes(text), 0, text.Length * 2)
        WriteBVarChar(w, server)
        WriteBVarChar(w, "")
        w.Write(BitConverter.GetBytes(1), 0, 4)
    End Sub

    Private Sub EnvChange(ByVal w As MemoryStream, ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        w.WriteByte(&HE3)
        WriteUShort(w, 3 + (newValue.Length + oldValue.Length) * 2)
        w.WriteByte(type)
        WriteBVarChar(w, newValue)
        WriteBVarChar(w, oldValue)
    End Sub

    Private Sub Done(ByVal w As MemoryStream, ByVal token As Byte, ByVal status As Integer, ByVal command As Integer, ByVal count As Long)
        w.WriteByte(token)
        WriteUShort(w, status)
        WriteUShort(w, command)
        w.Write(BitConverter.GetBytes(count), 0, 8)
    End Sub

    Private Sub WriteUShort(ByVal w As MemoryStream, ByVal value As Integer)
        w.WriteByte(CByte(value And 255))
        w.WriteByte(CByte((value >> 8) And 255))
    End Sub

    Private Sub WriteBigEndian(ByVal w As MemoryStream, ByVal value As Integer)
        w.WriteByte(CByte((value >> 8) And 255))
        w.WriteByte(CByte(value And 255))
    End Sub

    Private Sub WriteBVarChar(ByVal w As MemoryStream, ByVal text As String)
        w.WriteByte(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text), 0, text.Length * 2)
    End Sub

End Module
