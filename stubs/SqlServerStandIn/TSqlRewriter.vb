' Stand-in for SQL Server (not to be had here): rewrites the T-SQL that the OnSite Service code
' and the Foundation stand-in send into PostgreSQL. Names lose their brackets and dbo. and fold to
' lower case, so they match whatever their case, as on SQL Server.
Imports System.Text
Imports System.Text.RegularExpressions

Friend Class RewrittenStatement
    Public Sql As String
    Public ReadOnly Parameters As New List(Of String)
    Public Command As UShort
    Public IsTransactionFree As Boolean
End Class

Friend Module TSqlRewriter
    Private Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private ReadOnly s_StatementStarts As New Regex("^\s*(ALTER|INSERT|UPDATE|DELETE|CREATE|DROP)\b", RegexOptions.IgnoreCase)
    Private ReadOnly s_Reserved As New HashSet(Of String)({"all", "analyse", "analyze", "and", "any", "array", "as", "asc", "both", "case", "cast", "check", "collate",
        "column", "constraint", "create", "default", "desc", "distinct", "do", "else", "end", "except", "false", "fetch", "for", "foreign", "from", "grant",
        "group", "having", "in", "initially", "intersect", "into", "lateral", "leading", "limit", "not", "null", "offset", "on", "only", "or", "order",
        "primary", "references", "returning", "select", "some", "table", "then", "to", "true", "union", "unique", "user", "using", "when", "where", "window", "with"})

    Public Function Rewrite(batch As String) As List(Of RewrittenStatement)
        Return Split(batch).Select(AddressOf RewriteStatement).ToList()
    End Function

    ''' <summary>
    ''' Splits a batch at semicolons, and at lines that start a new statement, outside strings,
    ''' brackets, comments and parentheses.
    ''' </summary>
    Private Function Split(batch As String) As List(Of String)
        Dim result As New List(Of String)
        Dim current As New StringBuilder
        Dim depth = 0
        Dim i = 0
        While i < batch.Length
            Dim c = batch(i)
            If c = "'"c OrElse c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, c)
                Dim j = i + 1
                While j < batch.Length
                    If batch(j) = close Then
                        If j + 1 < batch.Length AndAlso batch(j + 1) = close AndAlso c <> "["c Then j += 1 Else Exit While
                    End If
                    j += 1
                End While
                current.Append(batch, i, Math.Min(j, batch.Length - 1) - i + 1)
                i = j + 1
                Continue While
            End If
            If c = "-"c AndAlso i + 1 < batch.Length AndAlso batch(i + 1) = "-"c Then
                While i < batch.Length AndAlso batch(i) <> vbLf
                    i += 1
                End While
                Continue While
            End If
            If c = "("c Then depth += 1
            If c = ")"c Then depth -= 1
            If c = ";"c AndAlso depth = 0 Then
                result.Add(current.ToString())
                current.Clear()
            ElseIf c = vbLf AndAlso depth = 0 AndAlso current.ToString().Trim().Length > 0 AndAlso s_StatementStarts.IsMatch(batch.Substring(i + 1, Math.Min(40, batch.Length - i - 1))) Then
                result.Add(current.ToString())
                current.Clear()
            Else
                current.Append(c)
            End If
            i += 1
        End While
        result.Add(current.ToString())
        Return result.Where(Function(s) s.Trim().Length > 0).ToList()
    End Function

    Private Function PostgreSqlName(name As String) As String
        Dim lower = name.ToLowerInvariant()
        If Regex.IsMatch(lower, "^[a-z_][a-z0-9_]*$") AndAlso Not s_Reserved.Contains(lower) Then Return lower
        Return """" & lower.Replace("""", """""") & """"
    End Function

    ''' <summary>The object of OBJECT_ID('[dbo].[Name]'), OBJECT_ID('tempdb..#Name') or sys.objects.</summary>
    Private Function ObjectName(text As String) As String
        Dim last = text.Split("."c).Last().Trim("["c, "]"c)
        If last.StartsWith("#") Then last = "tmp_" & last.Substring(1)
        ' PostgreSQL keeps the first 63 characters of a name.
        last = last.ToLowerInvariant()
        ' Names longer than 63 characters are cut, so two long names that share their first 63
        ' characters meet here, while SQL Server keeps names of up to 128 characters apart.
        Return If(last.Length > 63, last.Substring(0, 63), last)
    End Function

    Private Function RewriteStatement(statement As String) As RewrittenStatement
        Dim result As New RewrittenStatement
        Dim sql = statement.Trim()

        ' The optional second argument of OBJECT_ID, the object type, is dropped, so a relation of
        ' any kind with that name matches, where SQL Server gives NULL for an object of another
        ' type.
        sql = Regex.Replace(sql, "OBJECT_ID\s*\(\s*N?'([^']*)'\s*(,\s*N?'[^']*'\s*)?\)", Function(m) $"(to_regclass('{ObjectName(m.Groups(1).Value)}')::oid::int)", Options)
        sql = Regex.Replace(sql, "FROM\s+sys\.objects\s+WHERE\s+name\s*=\s*(?:N?'([^']*)'|(@\w+))",
                            Function(m) "FROM (SELECT conname::text AS name FROM pg_constraint UNION ALL SELECT relname::text FROM pg_class) sys_objects WHERE name = " &
                                        If(m.Groups(2).Success, $"left(lower(CAST({m.Groups(2).Value} AS text)), 63)", $"'{ObjectName(m.Groups(1).Value)}'"), Options)

        ' String literals are set aside, so that nothing below touches them.
        Dim literals As New List(Of String)
        sql = Regex.Replace(sql, "N?'((?:[^']|'')*)'", Function(m)
                                                            literals.Add("'" & m.Groups(1).Value & "'")
                                                            Return ChrW(1) & (literals.Count - 1).ToString() & ChrW(1)
                                                        End Function)

        sql = Regex.Replace(sql, "\[([^\]]+)\]", Function(m) PostgreSqlName(m.Groups(1).Value))
        sql = Regex.Replace(sql, "\bdbo\s*\.\s*", "", Options)
        sql = Regex.Replace(sql, "#(\w+)", Function(m) "tmp_" & m.Groups(1).Value.ToLowerInvariant())
        sql = Regex.Replace(sql, "\bCREATE\s+TABLE\s+tmp_", "CREATE TEMP TABLE tmp_", Options)
        sql = Regex.Replace(sql, "(?<!@)@(\w+)", Function(m)
                                                      Dim name = m.Groups(1).Value
                                                      Dim index = result.Parameters.FindIndex(Function(p) p.Equals(name, StringComparison.OrdinalIgnoreCase))
                                                      If index < 0 Then
                                                          result.Parameters.Add(name)
                                                          index = result.Parameters.Count - 1
                                                      End If
                                                      Return "$" & (index + 1).ToString()
                                                  End Function)

        sql = Regex.Replace(sql, "\bn?varchar\s*\(\s*max\s*\)", "text", Options)
        sql = Regex.Replace(sql, "\bnvarchar\s*\(", "varchar(", Options)
        sql = Regex.Replace(sql, "\buniqueidentifier\b", "uuid", Options)
        ' Both datetime and datetime2 keep milliseconds here, while SQL Server's datetime rounds
        ' to steps of about 3 ms and datetime2 keeps 100 ns by default.
        sql = Regex.Replace(sql, "\bdatetime2?\b", "timestamp(3)", Options)
        sql = Regex.Replace(sql, "\bbit\b", "boolean", Options)
        sql = Regex.Replace(sql, "\btinyint\b", "smallint", Options)
        ' GENERATED BY DEFAULT accepts an identity value given in an INSERT, which SQL Server
        ' refuses unless IDENTITY_INSERT is on.
        sql = Regex.Replace(sql, "\bIDENTITY\s*\(\s*(\d+)\s*,\s*(\d+)\s*\)", "GENERATED BY DEFAULT AS IDENTITY (START WITH $1 INCREMENT BY $2)", Options)
        sql = Regex.Replace(sql, "\s+SPARSE\b", "", Options)
        sql = Regex.Replace(sql, "\s+(NON)?CLUSTERED\b", "", Options)
        sql = Regex.Replace(sql, "\bNEWID\s*\(\s*\)", "gen_random_uuid()", Options)
        ' lastval() gives the session's last sequence value from any scope and fails before one is
        ' drawn, where SCOPE_IDENTITY keeps to the current scope and gives NULL.
        sql = Regex.Replace(sql, "\bSCOPE_IDENTITY\s*\(\s*\)", "lastval()", Options)
        ' localtimestamp stays at the start of the PostgreSQL transaction, where GETDATE gives the
        ' time of each statement.
        sql = Regex.Replace(sql, "\bGETDATE\s*\(\s*\)", "localtimestamp", Options)
        sql = Regex.Replace(sql, "\bGETUTCDATE\s*\(\s*\)", "(now() AT TIME ZONE 'utc')", Options)
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "COALESCE(", Options)
        If Regex.IsMatch(sql, "^(CREATE|ALTER)\s+TABLE\b", Options) Then sql = Regex.Replace(sql, "\s+ASC\b", "", Options)
        sql = RewriteAlterTable(sql)

        sql = Regex.Replace(sql, ChrW(1) & "(\d+)" & ChrW(1), Function(m) literals(Integer.Parse(m.Groups(1).Value)))
        result.Sql = sql

        Dim first = Regex.Match(sql, "^\s*\(*\s*(\w+)").Groups(1).Value.ToUpperInvariant()
        result.Command = CUShort(If(first = "INSERT", &HC3, If(first = "UPDATE", &HC5, If(first = "DELETE", &HC4, If(first = "SELECT" OrElse first = "WITH", &HC1, 0)))))
        result.IsTransactionFree = Regex.IsMatch(sql, "^(CREATE|DROP)\s+DATABASE\b", Options)
        ' SQL Server drops a database that idle pooled sessions still hold; PostgreSQL needs FORCE.
        If Regex.IsMatch(sql, "^DROP\s+DATABASE\b", Options) Then result.Sql &= " WITH (FORCE)"
        Return result
    End Function

    ''' <summary>
    ''' ALTER TABLE t ADD c ... becomes ADD COLUMN; ALTER TABLE t DROP name drops a constraint;
    ''' ALTER COLUMN c type [NOT] NULL becomes a type change and a nullability change.
    ''' </summary>
    Private Function RewriteAlterTable(sql As String) As String
        Dim m = Regex.Match(sql, "^ALTER\s+TABLE\s+(\S+)\s+(ADD|DROP|ALTER\s+COLUMN)\s+(.*)$", Options)
        If Not m.Success Then Return sql
        Dim table = m.Groups(1).Value
        Dim action = m.Groups(2).Value.ToUpperInvariant()
        Dim rest = m.Groups(3).Value.Trim()
        If action = "ADD" Then
            If Regex.IsMatch(rest, "^(CONSTRAINT|PRIMARY|FOREIGN|UNIQUE|CHECK|COLUMN)\b", Options) Then Return sql
            Return $"ALTER TABLE {table} " & String.Join(", ", SplitTopLevel(rest).Select(Function(c) "ADD COLUMN " & c.Trim()))
        ElseIf action = "DROP" Then
            If Regex.IsMatch(rest, "^(CONSTRAINT|COLUMN)\b", Options) Then Return sql
            Return $"ALTER TABLE {table} DROP CONSTRAINT {rest}"
        End If
        Dim column = Regex.Match(rest, "^(\S+)\s+(.*?)\s*(NOT\s+NULL|NULL)?$", Options)
        Dim name = column.Groups(1).Value
        Dim type = column.Groups(2).Value
        Dim result = $"ALTER TABLE {table} ALTER COLUMN {name} TYPE {type} USING {name}::{type}"
        If column.Groups(3).Success Then result &= $", ALTER COLUMN {name} " & If(column.Groups(3).Value.ToUpperInvariant().StartsWith("NOT"), "SET NOT NULL", "DROP NOT NULL")
        Return result
    End Function

    Private Function SplitTopLevel(text As String) As List(Of String)
        Dim parts As New List(Of String)
        Dim depth = 0
        Dim start = 0
        For i = 0 To text.Length - 1
            If text(i) = "("c Then depth += 1
            If text(i) = ")"c Then depth -= 1
            If text(i) = ","c AndAlso depth = 0 Then
                parts.Add(text.Substring(start, i - start))
                start = i + 1
            End If
        Next
        parts.Add(text.Substring(start))
        Return parts
    End Function
End Module
