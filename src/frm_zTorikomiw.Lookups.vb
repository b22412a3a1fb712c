' Looks up rows in the book tables (T＿図書, T＿図書詳細) by registration number, ISBN or title, and
' converts kana to half-width. Every lookup reuses the form's shared oCommand, oDataReader and
' oConn: it sets CommandText, replaces the single parameter, runs a reader and reads at most the
' first row. Each Finally closes the reader and clears the parameters, so the shared command is
' empty again for the next lookup. On an exception each lookup shows the message and returns a
' sentinel value, and all but TosyoID also close oConn.
Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop
Imports System.Data.SqlClient
Imports MaskedBox

Partial Public Class frm_zTorikomiw
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Converts in two steps, first to katakana and then to narrow width, so both hiragana and
    ''' full-width katakana come out as half-width katakana; for example "あ" becomes "ア" and then
    ''' "ｱ".
    ''' </summary>
    Private Function halfkana(ByVal IN_Kana As String) As String
        Dim Kana As String
        Kana = StrConv(IN_Kana, vbKatakana)
        halfkana = StrConv(Kana, vbNarrow)
    End Function


    ''' <summary>
    ''' Returns an Integer status rather than an ID: 1 if any T＿図書 row has this registration number,
    ''' 0 if none does, and 2 after an exception, in which case oConn has been closed and must be
    ''' reopened before the next lookup.
    ''' </summary>
    Private Function ZousyoJyuufuku(ByVal IN_登録番号 As String) As Integer
        Dim MySQL As String
        MySQL = "SELECT 登録番号 "
        MySQL = MySQL & "FROM T＿図書 "
        MySQL = MySQL & "WHERE 登録番号=@登録番号"
        Try
            oCommand.CommandText = MySQL
            ' The command object is shared, so parameters left by an earlier lookup are removed
            ' before this query's one parameter is added.
            oCommand.Parameters.Clear()
            oCommand.Parameters.AddWithValue("@登録番号", IN_登録番号)
            oDataReader = oCommand.ExecuteReader()

            If oDataReader.HasRows Then
                ZousyoJyuufuku = 1
            Else
                ZousyoJyuufuku = 0
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            If Not oDataReader Is Nothing Then oDataReader.Close()
            oConn.Close()
            ZousyoJyuufuku = 2
            ' Finally still runs on this jump, so the reader is closed and the parameters cleared
            ' before the function returns 2.
            GoTo TS_END
        Finally
            If Not oDataReader Is Nothing Then oDataReader.Close()
            If Not oCommand Is Nothing Then oCommand.Parameters.Clear()
        End Try

TS_END:
    End Function
    ''' <summary>
    ''' Returns the ID of the first matching row, or "0" if there is none. On error it returns "-1"
    ''' and, unlike the other lookups, leaves the connection open.
    ''' </summary>
    Private Function TosyoID(ByVal IN_登録番号 As String) As String
        Dim MySQL As String
        MySQL = "SELECT ID "
        MySQL = MySQL & "FROM T＿図書 "
        MySQL = MySQL & "WHERE 登録番号=@登録番号"
        Try
            oCommand.CommandText = MySQL
            oCommand.Parameters.Clear()
            oCommand.Parameters.AddWithValue("@登録番号", IN_登録番号)
            oDataReader = oCommand.ExecuteReader()

            If oDataReader.HasRows Then
                oDataReader.Read()
                ' The ID column comes back as Object; with Option Strict Off it is converted
                ' implicitly to the String return type.
                TosyoID = oDataReader("ID")
            Else
                'コード存在しない
                TosyoID = "0"
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            If Not oDataReader Is Nothing Then oDataReader.Close()
            TosyoID = "-1"
            GoTo TS_END
        Finally
            If Not oDataReader Is Nothing Then oDataReader.Close()
            If Not oCommand Is Nothing Then oCommand.Parameters.Clear()
        End Try

TS_END:
    End Function
    ''' <summary>
    ''' Matches the ISBN string exactly as given, with no normalisation, and returns the first row's
    ''' ID, "0" if there is no match, or "-1" after an error once oConn has been closed.
    ''' </summary>
    Private Function ZousyoISBNJyuufuku(ByVal IN_ISBN As String) As String
        Dim MySQL As String
        MySQL = "SELECT ID "
        MySQL = MySQL & "FROM T＿図書詳細 "
        MySQL = MySQL & "WHERE ISBN=@ISBN"
        Try
            oCommand.CommandText = MySQL
            oCommand.Parameters.Clear()
            oCommand.Parameters.AddWithValue("@ISBN", IN_ISBN)
            oDataReader = oCommand.ExecuteReader()

            If oDataReader.HasRows Then
                oDataReader.Read()
                ZousyoISBNJyuufuku = oDataReader("ID")
            Else
                'コード存在しない
                ZousyoISBNJyuufuku = "0"
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            If Not oDataReader Is Nothing Then oDataReader.Close()
            oConn.Close()
            ZousyoISBNJyuufuku = "-1"
            GoTo TS_END
        Finally
            If Not oDataReader Is Nothing Then oDataReader.Close()
            If Not oCommand Is Nothing Then oCommand.Parameters.Clear()
        End Try

TS_END:
    End Function

    ''' <summary>
    ''' Normalises the input to a hyphenated 13-digit ISBN before querying, so 9-, 10-, 12- and
    ''' 13-digit forms, with or without hyphens, all reach the same stored value. The return values
    ''' follow ZousyoISBNJyuufuku.
    ''' </summary>
    Private Function ZousyoISBNID(ByVal IN_ISBN As String) As String
        Dim MySQL As String
        Dim ZousyoISBN13 As String
        Dim ZISBN As String

        ZousyoISBN13 = IN_ISBN
        ZousyoISBN13 = ZousyoISBN13.Replace("-", "")
        ' Ten digits means a check digit is present. For example, "4-12-345678-9" loses its last
        ' character, leaving "412345678", and becomes "978412345678" plus CheckDigit's result.
        If Len(ZousyoISBN13) = 10 Then
            'ISBN取得
            IN_ISBN = Microsoft.VisualBasic.Left(IN_ISBN, Len(IN_ISBN) - 1)
            IN_ISBN = IN_ISBN.Replace("-", "")
            ZousyoISBN13 = Microsoft.VisualBasic.Left(ZousyoISBN13, Len(ZousyoISBN13) - 1)
            ' CheckDigit's result for the twelve digits starting with 978 is appended, giving
            ' thirteen digits.
            ZousyoISBN13 = "978" & IN_ISBN & CheckDigit("978" & ZousyoISBN13)

            ZISBN = ZousyoISBN13
            ' CDbl turns the digit string into a number so that the custom format can insert
            ' hyphens in 3-1-6-2-1 groups, for example "978-4-123456-78-" followed by the check
            ' digit.
            ZousyoISBN13 = Format(CDbl(ZISBN), "###-#-######-##-#")

        ElseIf Len(ZousyoISBN13) = 9 Then

            IN_ISBN = IN_ISBN.Replace("-", "")
            ZousyoISBN13 = "978" & IN_ISBN & CheckDigit("978" & ZousyoISBN13)
            ZISBN = ZousyoISBN13
            ZousyoISBN13 = Format(CDbl(ZISBN), "###-#-######-##-#")

        ElseIf Len(ZousyoISBN13) = 12 Then

            ZISBN = ZousyoISBN13 & CheckDigit(ZousyoISBN13)
            ZousyoISBN13 = Format(CDbl(ZISBN), "###-#-######-##-#")

        ElseIf Len(ZousyoISBN13) = 13 Then

            ZISBN = ZousyoISBN13
            ZousyoISBN13 = Format(CDbl(ZISBN), "###-#-######-##-#")

        End If
        IN_ISBN = ZousyoISBN13
        MySQL = "SELECT ID "
        MySQL = MySQL & "FROM T＿図書詳細 "
        MySQL = MySQL & "WHERE ISBN=@ISBN"
        Try
            oCommand.CommandText = MySQL
            oCommand.Parameters.Clear()
            ' The comparison is an exact string equality, so a row matches only if its ISBN is
            ' stored in the same hyphenated layout that was built above.
            oCommand.Parameters.AddWithValue("@ISBN", IN_ISBN)
            oDataReader = oCommand.ExecuteReader()
            If oDataReader.HasRows Then
                oDataReader.Read()
                ZousyoISBNID = oDataReader("ID")
            Else
                'コード存在しない
                ZousyoISBNID = "0"
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            If Not oDataReader Is Nothing Then oDataReader.Close()
            oConn.Close()
            ZousyoISBNID = "-1"
            GoTo TS_END
        Finally
            If Not oDataReader Is Nothing Then oDataReader.Close()
            If Not oCommand Is Nothing Then oCommand.Parameters.Clear()
        End Try

TS_END:
    End Function
    ''' <summary>
    ''' Finds the first row whose title matches exactly and returns its ID, "0" if none matches, or
    ''' "-1" after an error.
    ''' </summary>
    Private Function ZousyoSyomeiJyuufuku(ByVal IN_Syomei As String) As String
        Dim MySQL As String
        MySQL = "SELECT ID "
        MySQL = MySQL & "FROM T＿図書詳細 "
        MySQL = MySQL & "WHERE 書名=@書名"
        Try
            oCommand.CommandText = MySQL
            oCommand.Parameters.Clear()
            oCommand.Parameters.AddWithValue("@書名", IN_Syomei)
            oDataReader = oCommand.ExecuteReader()

            If oDataReader.HasRows Then
                oDataReader.Read()
                ZousyoSyomeiJyuufuku = oDataReader("ID")
            Else
                'コード存在しない
                ZousyoSyomeiJyuufuku = "0"
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            If Not oDataReader Is Nothing Then oDataReader.Close()
            oConn.Close()
            ZousyoSyomeiJyuufuku = "-1"
            GoTo TS_END
        Finally
            If Not oDataReader Is Nothing Then oDataReader.Close()
            If Not oCommand Is Nothing Then oCommand.Parameters.Clear()
        End Try

TS_END:
    End Function

    ''' <summary>
    ''' Runs the same title query as ZousyoSyomeiJyuufuku and returns the same values: the first
    ''' matching ID, "0" if none matches, or "-1" after an error once oConn has been closed.
    ''' </summary>
    Private Function ZousyoSyomeiID(ByVal IN_Syomei As String) As String
        Dim MySQL As String
        MySQL = "SELECT ID "
        MySQL = MySQL & "FROM T＿図書詳細 "
        MySQL = MySQL & "WHERE 書名=@書名"
        Try
            oCommand.CommandText = MySQL
            oCommand.Parameters.Clear()
            oCommand.Parameters.AddWithValue("@書名", IN_Syomei)
            oDataReader = oCommand.ExecuteReader()

            If oDataReader.HasRows Then
                oDataReader.Read()
                ZousyoSyomeiID = oDataReader("ID")
            Else
                'コード存在しない
                ZousyoSyomeiID = "0"
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            If Not oDataReader Is Nothing Then oDataReader.Close()
            oConn.Close()
            ZousyoSyomeiID = "-1"
            GoTo TS_END
        Finally
            If Not oDataReader Is Nothing Then oDataReader.Close()
            If Not oCommand Is Nothing Then oCommand.Parameters.Clear()
        End Try

TS_END:
    End Function

End Class
