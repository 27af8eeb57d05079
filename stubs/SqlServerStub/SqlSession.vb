' Part of the SQL Server stand-in (see TdsServer.vb): one client's session. It splits T-SQL into
' statements, does the T-SQL that SQLite lacks (use, transactions with @@trancount, if, while,
' @@spid and @@rowcount, db..sysobjects, master..sysdatabases, top) and sends the rest to SQLite.
Imports Mono.Data.Sqlite

Friend Class Tok
    ' w word, q bracketed or double-quoted name, s string, v variable, n number, p punctuation
    Public Kind As Char
    ' For q the name itself, for s the literal without an N prefix, else the source text.
    Public Text As String
    Public Start As Integer
    Public Finish As Integer

    Public ReadOnly Property Up As String
        Get
            Return If(Kind = "w"c, Text.ToUpperInvariant(), "")
        End Get
    End Property
End Class

' A statement: its first keyword and tokens; for IF and WHILE the tokens are the condition.
Friend Class Stmt
    Public Kind As String
    Public First As Integer
    Public Last As Integer
    Public Body As Stmt
    Public ElseBody As Stmt
End Class

Friend Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Public Class SqlSession
    Private Shared ReadOnly Keywords As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "SET", "USE", "BEGIN", "COMMIT", "ROLLBACK", "IF", "WHILE", "CREATE", "DROP", "ALTER"}
    Private ReadOnly _folder As String
    Private ReadOnly _spid As Integer
    Private _conn As SqliteConnection
    Private _loginDb As String
    Private _attached As New List(Of String)
    Private _tranCount As Integer
    Private _rowCount As Integer
    Private _fmtOnly As Boolean
    ' The batch being run.
    Private _src As String
    Private _toks As List(Of Tok)
    Private _params As Dictionary(Of String, Object)
    Private _w As TokenWriter
    Private _doneToken As Byte

    Public Database As String

    Public Sub New(folder As String, spid As Integer)
        _folder = folder
        _spid = spid
    End Sub

    Public Sub Use(name As String)
        Dim found As String = FindDb(name)
        Dim conn As New SqliteConnection("Data Source=" & DbFile(found))
        conn.Open()
        Close()
        _conn = conn
        _attached.Clear()
        Database = found
        If _loginDb Is Nothing Then _loginDb = found
    End Sub

    Public Sub Close()
        If _conn IsNot Nothing Then _conn.Dispose()
    End Sub

    ' A pooled connection taken again: its transaction (unless kept) and database go back.
    Public Sub Reset(w As TokenWriter, rollback As Boolean)
        If rollback AndAlso _tranCount > 0 Then Exec("rollback")
        If rollback Then _tranCount = 0
        _fmtOnly = False
        If Database <> _loginDb Then
            Dim old As String = Database
            Use(_loginDb)
            w.EnvChange(1, Database, old)
        End If
        w.U8(&HE3) : w.U16(3) : w.U8(18) : w.U8(0) : w.U8(0)
    End Sub

    ' The database's own name, whatever the case of name; an unknown one is error 911.
    Private Function FindDb(name As String) As String
        If String.Equals(name, "master", StringComparison.OrdinalIgnoreCase) Then Return "master"
        For Each f As String In Directory.GetFiles(_folder, "*.db")
            If String.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase) Then Return Path.GetFileNameWithoutExtension(f)
        Next
        Throw New SqlError(911, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
    End Function

    Private Function DbFile(name As String) As String
        ' master opens as an in-memory SQLite database, so anything a session creates there is
        ' lost when it closes or uses another database, unlike SQL Server's master, which
        ' persists.
        Return If(name = "master", ":memory:", Path.Combine(_folder, name & ".db"))
    End Function

    ' Runs a batch, or the statement of sp_executesql when inProc, and writes its reply.
    Public Sub Execute(sql As String, params As Dictionary(Of String, Object), w As TokenWriter, inProc As Boolean)
        _src = sql
        _toks = Tokenize(sql)
        _params = params
        _w = w
        _doneToken = If(inProc, CByte(&HFF), CByte(&HFD))
        Dim status As Integer = 0
        Try
            Dim i As Integer = 0
            Do While i < _toks.Count
                If _toks(i).Text = ";" Then
                    i += 1
                Else
                    Run(Parse(i))
                End If
            Loop
        Catch ex As Exception
            ' Any exception other than SqlError is reported as error 50000, always with severity
            ' 16, and the first error ends the whole batch, whereas SQL Server gives its own
            ' numbers and goes on with the next statement after most such errors.
            Dim number As Integer = If(TypeOf ex Is SqlError, CType(ex, SqlError).Number, 50000)
            Dim lines As String() = ex.Message.Trim().Split(ControlChars.Lf)
            w.Error(number, lines(lines.Length - 1).Trim(), 16)
            status = 2
        End Try
        If inProc Then
            w.U8(&H79) : w.Bytes(BitConverter.GetBytes(0))
            w.Done(&HFE, status, 0, 0)
        Else
            w.Done(&HFD, status, 0, 0)
        End If
    End Sub

    Private Function Parse(ByRef i As Integer) As Stmt
        If i >= _toks.Count Then Throw New SqlError(102, "Incorrect syntax near the end of the batch.")
        Dim s As New Stmt With {.Kind = _toks(i).Up, .First = i}
        Dim depth As Integer = 0
        Dim block As Integer = 0
        If s.Kind = "IF" OrElse s.Kind = "WHILE" Then
            i += 1
            s.First = i
            Do While i < _toks.Count AndAlso Not (depth = 0 AndAlso Array.IndexOf(Keywords, _toks(i).Up) >= 0)
                depth += Nesting(_toks(i))
                i += 1
            Loop
            s.Last = i - 1
            s.Body = Parse(i)
            If s.Kind = "IF" AndAlso i < _toks.Count AndAlso _toks(i).Up = "ELSE" Then
                i += 1
                s.ElseBody = Parse(i)
            End If
            Return s
        End If
        ' A statement ends at ";", at ELSE, or where the next statement plainly starts.
        Dim seenSet As Boolean = False
        Dim seenSelect As Boolean = False
        i += 1
        Do While i < _toks.Count
            Dim t As Tok = _toks(i)
            Dim up As String = t.Up
            If t.Kind = "p"c Then
                If t.Text = ";" AndAlso depth = 0 AndAlso block = 0 Then Exit Do
                depth += Nesting(t)
            ElseIf up = "CASE" OrElse (up = "BEGIN" AndAlso s.Kind = "CREATE") Then
                block += 1
            ElseIf up = "END" Then
                block -= 1
            ElseIf depth = 0 AndAlso block = 0 AndAlso (up = "ELSE" OrElse StartsNext(s.Kind, up, _toks(i - 1).Up, seenSet, seenSelect)) Then
                Exit Do
            End If
            i += 1
        Loop
        s.Last = i - 1
        Return s
    End Function

    Private Shared Function Nesting(t As Tok) As Integer
        If t.Text = "(" Then Return 1
        If t.Text = ")" Then Return -1
        Return 0
    End Function

    ' Whether keyword up starts a new statement after one of kind (T-SQL needs no ";"). Only the
    ' kinds before IF in Keywords end that way; the others, and SQLite's own, end at ";".
    Private Shared Function StartsNext(kind As String, up As String, prev As String, ByRef seenSet As Boolean, ByRef seenSelect As Boolean) As Boolean
        If Array.IndexOf(Keywords, kind) < 0 OrElse Array.IndexOf(Keywords, kind) >= 9 Then Return False
        Select Case up
            Case "SELECT", "VALUES"
                If prev = "UNION" OrElse prev = "ALL" OrElse prev = "EXCEPT" OrElse prev = "INTERSECT" Then Return False
                If kind = "INSERT" AndAlso Not seenSelect Then
                    seenSelect = True
                    Return False
                End If
                Return up = "SELECT"
            Case "SET"
                If kind = "UPDATE" AndAlso Not seenSet Then
                    seenSet = True
                    Return False
                End If
                Return True
            Case "UPDATE"
                Return prev <> "DO"
        End Select
        Return Array.IndexOf(Keywords, up) >= 0
    End Function

    Private Sub Run(s As Stmt)
        Select Case s.Kind
            Case "IF"
                If Test(s) Then
                    Run(s.Body)
                ElseIf s.ElseBody IsNot Nothing Then
                    Run(s.ElseBody)
                End If
            Case "WHILE"
                Do While Test(s)
                    Run(s.Body)
                Loop
            Case "USE"
                Dim old As String = Database
                Use(_toks(s.First + 1).Text)
                _w.EnvChange(1, Database, old)
                Done(0, 0, False)
            Case "SET"
                ' SET options other than FMTONLY, including SET NOCOUNT ON and SET @variable, are
                ' accepted and ignored, so row counts are still sent, unlike SQL Server.
                If s.Last > s.First AndAlso _toks(s.First + 1).Up = "FMTONLY" Then _fmtOnly = _toks(s.Last).Up = "ON"
                Done(0, 0, False)
            Case "BEGIN"
                ' Any statement that starts with BEGIN counts as BEGIN TRANSACTION, so a BEGIN ...
                ' END block outside CREATE is not a plain block as it is in SQL Server.
                If _tranCount = 0 Then Exec("begin")
                _tranCount += 1
                Done(0, 0, False)
            Case "COMMIT"
                If _tranCount = 0 Then Throw New SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                _tranCount -= 1
                If _tranCount = 0 Then Exec("commit")
                Done(0, 0, False)
            Case "ROLLBACK"
                If _tranCount = 0 Then Throw New SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                _tranCount = 0
                Exec("rollback")
                Done(0, 0, False)
            Case Else
                RunSql(s)
        End Select
    End Sub

    Private Sub Done(curCmd As Integer, count As Integer, counted As Boolean)
        _rowCount = count
        _w.Done(_doneToken, If(counted, &H11, 1), curCmd, count)
    End Sub

    Private Sub Exec(sql As String)
        Using cmd As New SqliteCommand(sql, _conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Test(s As Stmt) As Boolean
        Using cmd As SqliteCommand = Command("select case when " & Translate(s.First, s.Last) & " then 1 else 0 end", s)
            Return CLng(cmd.ExecuteScalar()) = 1
        End Using
    End Function

    ' The SQLite command of a statement, with the parameters that it names.
    Private Function Command(sql As String, s As Stmt) As SqliteCommand
        Dim cmd As New SqliteCommand(sql, _conn)
        For j As Integer = s.First To s.Last
            Dim name As String = _toks(j).Text
            If _toks(j).Kind = "v"c AndAlso _params IsNot Nothing AndAlso _params.ContainsKey(name) AndAlso Not cmd.Parameters.Contains(name) Then
                cmd.Parameters.Add(New SqliteParameter(name, _params(name)))
            End If
        Next
        Return cmd
    End Function

    Private Sub RunSql(s As Stmt)
        If _fmtOnly AndAlso s.Kind <> "SELECT" Then
            Done(0, 0, False)
            Return
        End If
        Using cmd As SqliteCommand = Command(Translate(s.First, s.Last), s)
            Using r As SqliteDataReader = cmd.ExecuteReader()
                If r.FieldCount = 0 Then
                    Dim dml As Integer = Array.IndexOf({"INSERT", "DELETE", "UPDATE"}, s.Kind)
                    If dml >= 0 Then Done(&HC3 + dml, Math.Max(r.RecordsAffected, 0), True) Else Done(0, 0, False)
                    Return
                End If
                Dim rows As New List(Of Object())
                Do While Not _fmtOnly AndAlso r.Read()
                    Dim values(r.FieldCount - 1) As Object
                    r.GetValues(values)
                    rows.Add(values)
                Loop
                Dim names(r.FieldCount - 1) As String
                Dim kinds(r.FieldCount - 1) As Char
                For c As Integer = 0 To names.Length - 1
                    names(c) = r.GetName(c)
                    kinds(c) = " "c
                    For Each row As Object() In rows
                        If IsDBNull(row(c)) Then Continue For
                        ' Column types come from the returned values, not the declared ones: every
                        ' integer is sent as bigint and a column with mixed kinds as
                        ' nvarchar(max), where SQL Server reports each column's declared type.
                        Dim k As Char = KindOf(row(c).GetType())
                        If kinds(c) = " "c Then kinds(c) = k Else If kinds(c) <> k Then kinds(c) = "s"c
                    Next
                    If kinds(c) = " "c Then
                        Try
                            kinds(c) = KindOf(r.GetFieldType(c))
                        Catch ex As Exception
                            kinds(c) = "s"c
                        End Try
                    End If
                Next
                _w.ColMetadata(names, kinds)
                For Each row As Object() In rows
                    _w.Row(kinds, row)
                Next
                Done(&HC1, rows.Count, True)
            End Using
        End Using
    End Sub

    Private Shared Function KindOf(t As Type) As Char
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Boolean : Return "b"c
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64 : Return "i"c
            Case TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal : Return "f"c
            Case TypeCode.DateTime : Return "d"c
        End Select
        If t Is GetType(Guid) Then Return "g"c
        If t Is GetType(Byte()) Then Return "x"c
        Return "s"c
    End Function

    ' The SQLite text of tokens first to last.
    Private Function Translate(first As Integer, last As Integer) As String
        Dim sb As New StringBuilder()
        Dim limits As New Stack(Of KeyValuePair(Of Integer, String))
        Dim depth As Integer = 0
        Dim pos As Integer = _toks(first).Start
        Dim j As Integer = first
        Do While j <= last
            Dim t As Tok = _toks(j)
            sb.Append(_src, pos, t.Start - pos)
            Dim text As String = t.Text
            If t.Text = "(" Then
                depth += 1
            ElseIf t.Text = ")" Then
                CloseLimits(sb, limits, depth)
                depth -= 1
            ElseIf t.Up = "TOP" AndAlso j > first AndAlso j < last AndAlso _toks(j + 1).Kind = "n"c AndAlso (_toks(j - 1).Up = "SELECT" OrElse _toks(j - 1).Up = "DISTINCT") Then
                limits.Push(New KeyValuePair(Of Integer, String)(depth, _toks(j + 1).Text))
                text = ""
                j += 1
            ElseIf t.Kind = "v"c AndAlso t.Text.StartsWith("@@") Then
                Select Case t.Text.ToUpperInvariant()
                    Case "@@SPID" : text = CStr(_spid)
                    Case "@@TRANCOUNT" : text = CStr(_tranCount)
                    Case "@@ROWCOUNT" : text = CStr(_rowCount)
                    ' Other @@ functions, such as @@VERSION or @@IDENTITY, become null here, while
                    ' SQL Server returns their values.
                    Case Else : text = "null"
                End Select
            ElseIf j + 3 <= last AndAlso (t.Kind = "w"c OrElse t.Kind = "q"c) AndAlso _toks(j + 1).Text = "." AndAlso _toks(j + 2).Text = "." Then
                text = Qualified(t.Text, _toks(j + 3).Text)
                j += 3
            ElseIf t.Kind = "q"c Then
                text = Quote(t.Text)
            End If
            sb.Append(text)
            pos = _toks(j).Finish
            j += 1
        Loop
        CloseLimits(sb, limits, 0)
        Return sb.ToString()
    End Function

    Private Shared Sub CloseLimits(sb As StringBuilder, limits As Stack(Of KeyValuePair(Of Integer, String)), depth As Integer)
        Do While limits.Count > 0 AndAlso limits.Peek().Key = depth
            sb.Append(" limit " & limits.Pop().Value)
        Loop
    End Sub

    Private Shared Function Quote(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    ' db..name: master..sysdatabases lists the databases, X..sysobjects the tables of X as
    ' type U, and any other name is the table of database X.
    Private Function Qualified(db As String, name As String) As String
        If name.ToUpperInvariant() = "SYSDATABASES" Then
            ' sysdatabases here has only a name column, while SQL Server's has many more.
            Exec("create temp table if not exists sysdatabases (name text)")
            Exec("delete from temp.sysdatabases")
            Dim names As New List(Of String) From {"master"}
            Dim files As String() = Directory.GetFiles(_folder, "*.db")
            Array.Sort(files, StringComparer.OrdinalIgnoreCase)
            For Each f As String In files
                Dim file As String = Path.GetFileNameWithoutExtension(f)
                If Not String.Equals(file, "master", StringComparison.OrdinalIgnoreCase) Then names.Add(file)
            Next
            For Each n As String In names
                Using cmd As New SqliteCommand("insert into temp.sysdatabases (name) values (@name)", _conn)
                    cmd.Parameters.Add(New SqliteParameter("@name", n))
                    cmd.ExecuteNonQuery()
                End Using
            Next
            Return "temp.sysdatabases"
        End If
        Dim schema As String = "main"
        If Not String.Equals(db, Database, StringComparison.OrdinalIgnoreCase) Then
            Dim found As String = FindDb(db)
            schema = Quote(found)
            If Not _attached.Contains(found) Then
                Using cmd As New SqliteCommand("attach database @file as " & schema, _conn)
                    cmd.Parameters.Add(New SqliteParameter("@file", DbFile(found)))
                    cmd.ExecuteNonQuery()
                End Using
                _attached.Add(found)
            End If
        End If
        If name.ToUpperInvariant() = "SYSOBJECTS" Then
            ' sysobjects gives only name and xtype from sqlite_master, and indexes and triggers
            ' keep SQLite's type names instead of SQL Server's codes.
            Return "(select name, case type when 'table' then 'U' when 'view' then 'V' else type end as xtype from " & schema & ".sqlite_master)"
        End If
        Return schema & "." & Quote(name)
    End Function

    Private Shared Function Tokenize(sql As String) As List(Of Tok)
        Dim list As New List(Of Tok)
        Dim n As Integer = sql.Length
        Dim i As Integer = 0
        Do While i < n
            Dim c As Char = sql(i)
            Dim start As Integer = i
            Dim nextC As Char = If(i + 1 < n, sql(i + 1), ControlChars.NullChar)
            Dim text As String = Nothing
            Dim kind As Char
            If Char.IsWhiteSpace(c) Then
                i += 1
                Continue Do
            ElseIf c = "-"c AndAlso nextC = "-"c Then
                i = sql.IndexOf(ControlChars.Lf, i)
                If i < 0 Then i = n
                Continue Do
            ElseIf c = "/"c AndAlso nextC = "*"c Then
                i = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(i < 0, n, i + 2)
                Continue Do
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nextC = "'"c) Then
                kind = "s"c
                If c <> "'"c Then i += 1
                Dim q As Integer = i
                i = EndQuoted(sql, i, "'"c)
                text = sql.Substring(q, i - q)
            ElseIf c = "["c OrElse c = """"c Then
                Dim close As Char = If(c = "["c, "]"c, """"c)
                kind = "q"c
                i = EndQuoted(sql, i, close)
                text = sql.Substring(start + 1, Math.Max(0, i - start - 2)).Replace(close & close, close)
            ElseIf c = "@"c OrElse c = "_"c OrElse c = "#"c OrElse Char.IsLetter(c) Then
                kind = If(c = "@"c, "v"c, "w"c)
                i += 1
                Do While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_@#$".IndexOf(sql(i)) >= 0)
                    i += 1
                Loop
            ElseIf Char.IsDigit(c) Then
                kind = "n"c
                Do While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "."c)
                    i += 1
                Loop
            Else
                kind = "p"c
                i += 1
            End If
            list.Add(New Tok With {.Kind = kind, .Start = start, .Finish = i, .Text = If(text, sql.Substring(start, i - start))})
        Loop
        Return list
    End Function

    ' The position after a quoted token that opens at i; a doubled closing character stays inside.
    Private Shared Function EndQuoted(sql As String, i As Integer, close As Char) As Integer
        Dim j As Integer = i + 1
        Do
            Dim k As Integer = sql.IndexOf(close, j)
            If k < 0 Then Return sql.Length
            If k + 1 < sql.Length AndAlso sql(k + 1) = close Then
                j = k + 2
            Else
                Return k + 1
            End If
        Loop
    End Function
End Class
