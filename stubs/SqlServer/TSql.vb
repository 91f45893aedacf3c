' Stand-in for SQL Server's T-SQL dialect (see SqlServerFactory.vb): rewrites the forms that the program and
' its schemas send, and SQLite lacks, into SQLite's; everything else passes as it is.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Module TSql
    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private Const Now As String = "(strftime('%Y-%m-%d %H:%M:%f','now','localtime'))"

    ''' <summary>
    ''' The SQLite form of one T-SQL batch.
    ''' </summary>
    Public Function Rewrite(sql As String) As String
        sql = Regex.Replace(sql, "\bSET\s+(IDENTITY_INSERT\s+\S+\s+(ON|OFF)|NOCOUNT\s+(ON|OFF))\s*;?", "", Opts)
        sql = Regex.Replace(sql, "\bDBCC\s+CHECKIDENT\s*\(\s*'([^']+)'\s*,\s*RESEED\s*(,\s*(-?\d+)\s*)?\)",
                            Function(m) If(m.Groups(3).Success,
                                ";UPDATE sqlite_sequence SET seq = " & m.Groups(3).Value & " WHERE name = '" & m.Groups(1).Value & "';",
                                ";UPDATE sqlite_sequence SET seq = MAX(seq, (SELECT IFNULL(MAX(rowid), 0) FROM [" & m.Groups(1).Value & "])) WHERE name = '" & m.Groups(1).Value & "';"), Opts)
        sql = Regex.Replace(sql, "@@IDENTITY|SCOPE_IDENTITY\(\)", "last_insert_rowid()", Opts)
        sql = Regex.Replace(sql, "\b(\[?dbo\]?\.)(?=\[?\w)", "", Opts)
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", Opts)
        sql = Regex.Replace(sql, "\bGETDATE\s*\(\s*\)", Now, Opts)
        sql = Regex.Replace(sql, "(?<![\w'])N'", "'", Opts)
        sql = ReplaceCalls(sql, "DATEDIFF", Function(a) "((strftime('%s', " & a(2) & ") / " & Seconds(a(0)) & ") - (strftime('%s', " & a(1) & ") / " & Seconds(a(0)) & "))")
        sql = ReplaceCalls(sql, "CONVERT", Function(a) "CAST(" & a(1) & " AS " & If(Regex.IsMatch(a(0), "CHAR|TEXT", Opts), "TEXT", a(0)) & ")")
        sql = Regex.Replace(sql, "^(\s*SELECT\s+(DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?(.*?)\s*;?\s*$", "$1$4 LIMIT $3", Opts)
        sql = Regex.Replace(sql, "^\s*UPDATE\s+(\w+)\s+SET\s+((?:[^()]|\((?<d>)|\)(?<-d>))*?)(?(d)(?!))\s+FROM\s+(.*?)\s+WHERE\s+(.*)$", AddressOf UpdateFrom, Opts)
        sql = Regex.Replace(sql, "\b(INT|BIGINT)\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?(\s+PRIMARY\s+KEY)?", "INTEGER PRIMARY KEY AUTOINCREMENT", Opts)
        sql = Regex.Replace(sql, "\(\s*MAX\s*\)", "", Opts)
        If Regex.IsMatch(sql, "\bCREATE\s+TABLE\b", Opts) Then sql = NumberChecks(sql)
        Return Concatenation(sql)
    End Function

    Private Function Seconds(part As String) As Integer
        Select Case part.Trim.ToLowerInvariant
            Case "second", "ss", "s" : Return 1
            Case "minute", "mi", "n" : Return 60
            Case "hour", "hh" : Return 3600
            Case Else : Return 86400
        End Select
    End Function

    ''' <summary>
    ''' UPDATE T SET T.c = S.x FROM T, S WHERE ...: SQLite names the target once and its columns bare. The FROM is
    ''' the first one outside parentheses, so a subquery may stand in SET.
    ''' </summary>
    Private Function UpdateFrom(m As Match) As String
        Dim target = m.Groups(1).Value
        Dim sets = Regex.Replace(m.Groups(2).Value, "(^|,)\s*" & target & "\.", "$1 ", RegexOptions.IgnoreCase)
        Dim sources = m.Groups(3).Value.Split(","c).Select(Function(s) s.Trim).Where(Function(s) Not s.Equals(target, StringComparison.OrdinalIgnoreCase))
        Return "UPDATE " & target & " SET " & sets & " FROM " & String.Join(", ", sources) & " WHERE " & m.Groups(4).Value
    End Function

    ''' <summary>
    ''' SQL Server refuses text that is not a number in a number column, and text longer than its column;
    ''' SQLite stores both unless a CHECK says no.
    ''' </summary>
    Private Function NumberChecks(sql As String) As String
        sql = Regex.Replace(sql, "^(\s*\[?(\w+)\]?\s+N?(VAR)?CHAR\s*\(\s*(\d+)\s*\)[^,\r\n]*?)(\s*,?\s*)$",
                            "$1 CHECK (length([$2]) <= $4)$5", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        Return Regex.Replace(sql, "^(\s*\[?(\w+)\]?\s+(INT|INTEGER|BIGINT|SMALLINT|TINYINT|BIT|DECIMAL|NUMERIC|MONEY|FLOAT|REAL)\b[^,\r\n]*?)(\s*,?\s*)$",
                             "$1 CHECK (typeof([$2]) IN ('integer', 'real', 'null'))$4", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
    End Function

    ''' <summary>
    ''' Replaces each call name(a, b, ...) with what make returns for its arguments, innermost calls included.
    ''' </summary>
    Private Function ReplaceCalls(sql As String, name As String, make As Func(Of String(), String)) As String
        Dim m = Regex.Match(sql, "\b" & name & "\s*\(", RegexOptions.IgnoreCase)
        While m.Success
            Dim args As New List(Of String)
            Dim depth = 0, start = m.Index + m.Length, i = start
            Do
                Dim c = sql(i)
                If c = "'"c Then
                    i = sql.IndexOf("'"c, i + 1)
                ElseIf c = "("c Then
                    depth += 1
                ElseIf c = ")"c OrElse (c = ","c AndAlso depth = 0) Then
                    If depth = 0 Then args.Add(sql.Substring(start, i - start).Trim) : start = i + 1
                    If c = ")"c Then
                        If depth = 0 Then Exit Do
                        depth -= 1
                    End If
                End If
                i += 1
            Loop
            Dim replacement = make(args.Select(Function(a) ReplaceCalls(a, name, make)).ToArray)
            sql = sql.Substring(0, m.Index) & replacement & sql.Substring(i + 1)
            m = Regex.Match(sql, "\b" & name & "\s*\(", RegexOptions.IgnoreCase)
        End While
        Return sql
    End Function

    ''' <summary>
    ''' T-SQL joins strings with +; next to a quoted literal that is SQLite's ||.
    ''' </summary>
    Private Function Concatenation(sql As String) As String
        Dim sb As New StringBuilder()
        Dim i = 0
        While i < sql.Length
            Dim c = sql(i)
            If c = "'"c Then
                Dim e = i + 1
                While e < sql.Length AndAlso Not (sql(e) = "'"c AndAlso (e + 1 >= sql.Length OrElse sql(e + 1) <> "'"c))
                    e += If(sql(e) = "'"c, 2, 1)
                End While
                sb.Append(sql, i, Math.Min(e + 1, sql.Length) - i)
                i = e + 1
                Continue While
            End If
            If c = "+"c AndAlso (sb.ToString.TrimEnd.EndsWith("'") OrElse sql.Substring(i + 1).TrimStart.StartsWith("'")) Then
                sb.Append("||")
            Else
                sb.Append(c)
            End If
            i += 1
        End While
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Runs a T-SQL script: batches split at GO lines; CREATE PROCEDURE keeps the procedure in the database.
    ''' </summary>
    Public Sub RunScript(connection As SqliteConnection, script As String)
        For Each batch In Regex.Split(script, "^\s*GO\s*$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            If batch.Trim = "" Then Continue For
            Dim proc = Regex.Match(batch, "^(?:\s|--[^\n]*\n)*CREATE\s+PROC(EDURE)?\s+(\[?dbo\]?\.)?\[?(\w+)\]?(.*?)\bAS\b(.*)$", Opts)
            Using cmd = connection.CreateCommand()
                If proc.Success Then
                    cmd.CommandText = "CREATE TABLE IF NOT EXISTS __procedures (name TEXT PRIMARY KEY COLLATE NOCASE, parameters TEXT, body TEXT); INSERT OR REPLACE INTO __procedures VALUES (@name, @parameters, @body)"
                    cmd.Parameters.AddWithValue("@name", proc.Groups(3).Value)
                    cmd.Parameters.AddWithValue("@parameters", proc.Groups(4).Value.Trim)
                    cmd.Parameters.AddWithValue("@body", proc.Groups(5).Value.Trim)
                Else
                    cmd.CommandText = RewriteStatements(batch)
                End If
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' The rewritten body of a kept procedure; parameters it declares and the command lacks get their defaults.
    ''' </summary>
    Public Function ProcedureBody(connection As SqliteConnection, name As String, parameters As SqliteParameterCollection) As String
        Dim declared As String, body As String
        Using cmd = connection.CreateCommand()
            cmd.CommandText = "SELECT parameters, body FROM __procedures WHERE name = @name"
            cmd.Parameters.AddWithValue("@name", Regex.Replace(name, "^(\[?dbo\]?\.)|[\[\]]", "", RegexOptions.IgnoreCase))
            Using r = cmd.ExecuteReader()
                If Not r.Read() Then Throw New SqliteException("Could not find stored procedure '" & name & "'.")
                declared = r.GetString(0)
                body = r.GetString(1)
            End Using
        End Using
        For Each p As Match In Regex.Matches(declared, "(@\w+)[^,=]*(=\s*('(?:[^']|'')*'|[^,\s]+))?")
            If Not parameters.Contains(p.Groups(1).Value) Then
                parameters.AddWithValue(p.Groups(1).Value, If(p.Groups(3).Success AndAlso Not p.Groups(3).Value.Equals("NULL", StringComparison.OrdinalIgnoreCase), CObj(p.Groups(3).Value.Trim("'"c)), DBNull.Value))
            End If
        Next
        Return RewriteStatements(body)
    End Function

    ''' <summary>
    ''' Rewrites each statement of a batch or procedure body (statements end with ";" at a line's end).
    ''' </summary>
    Private Function RewriteStatements(text As String) As String
        Return String.Join(";" & vbLf, Regex.Split(text, ";\s*$", RegexOptions.Multiline).Where(Function(s) s.Trim <> "").Select(AddressOf Rewrite))
    End Function
End Module
