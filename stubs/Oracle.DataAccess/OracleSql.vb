' Stand-in for ODP.NET (Oracle.DataAccess.dll) on MySqlConnector/MariaDB: how an Oracle SQL text is
' made into one that MariaDB runs in sql_mode=ORACLE. MariaDB's ORACLE mode runs most of the Oracle
' SQL as written; what it can't run is rewritten here:
'   - the connection-init block (execute immediate 'ALTER SESSION SET CURRENT_SCHEMA = s' /
'     'SET ROLE r IDENTIFIED BY p') becomes USE s / SET ROLE r (MariaDB roles have no password);
'   - DECLARE ... BEGIN INSERT ... RETURNING col INTO :p; END; becomes INSERT ... RETURNING col, the
'     command copying the returned value into the output parameter;
'   - DELETE t WHERE ... becomes DELETE FROM t WHERE ...;
'   - SELECT ... FROM t [WHERE w] START WITH c CONNECT BY child = PRIOR parent becomes a recursive
'     common table expression (WITH RECURSIVE), the WHERE filter applied after the walk, as on Oracle;
'   - :name bind markers (also written ": name") become MySqlConnector @ parameters;
'   - the column name REQUIRE, reserved in MariaDB, is quoted;
'   - CONVERT(text, 'charset') becomes the text: the connection's collation already compares without
'     accents, which is what converting to US7ASCII is for.
' Functions that Oracle has and MariaDB lacks (TO_DATE, NLSSORT) are created by setup.sql.

Imports System.Text
Imports System.Text.RegularExpressions

Namespace Client

    Friend NotInheritable Class RewrittenSql
        ''' <summary>The statement text, bind markers still in Oracle form.</summary>
        Public Text As String
        ''' <summary>The bind name after RETURNING ... INTO, or Nothing.</summary>
        Public ReturningInto As String
    End Class

    Friend Module OracleSql

        Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant

        Private ReadOnly s_immediateBlock As New Regex("^\s*BEGIN\s+((?:EXECUTE\s+IMMEDIATE\s+'(?:[^']|'')*'\s*;\s*)+)END\s*;?\s*$", Opts)
        Private ReadOnly s_immediate As New Regex("EXECUTE\s+IMMEDIATE\s+'((?:[^']|'')*)'", Opts)
        Private ReadOnly s_currentSchema As New Regex("^\s*ALTER\s+SESSION\s+SET\s+CURRENT_SCHEMA\s*=\s*(\S*)\s*$", Opts)
        Private ReadOnly s_setRole As New Regex("^\s*SET\s+ROLE\s+(\S+)\s+IDENTIFIED\s+BY\s+.*$", Opts)

        Private ReadOnly s_returningBlock As New Regex("^\s*(?:DECLARE\s.*?)?BEGIN\s+(?<stmt>.+?)\s+RETURNING\s+(?<col>[\w$#.""]+)\s+INTO\s+:\s*(?<out>[\w$#]+)\s*;\s*END\s*;?\s*$", Opts)
        Private ReadOnly s_returning As New Regex("^\s*(?<stmt>(?:INSERT|DELETE)\s.+?)\s+RETURNING\s+(?<col>[\w$#.""]+)\s+INTO\s+:\s*(?<out>[\w$#]+)\s*;?\s*$", Opts)

        Private ReadOnly s_deleteWithoutFrom As New Regex("(^|;|\bBEGIN\b)(\s*)DELETE\s+(?!FROM\b)([\w$#.""]+)(?=\s+WHERE\b|\s*;|\s*$)", Opts)

        Private ReadOnly s_convertCharset As New Regex("\bCONVERT\s*\(((?>[^(),']+|,|'(?:[^']|'')*'|\((?<d>)|\)(?<-d>))*?)(?(d)(?!))\s*,\s*'\w+'\s*\)", Opts)

        Private ReadOnly s_startWith As New Regex("\bSTART\s+WITH\b", Opts)
        Private ReadOnly s_connectBy As New Regex("^\s*SELECT\s+(?<cols>.+?)\s+FROM\s+(?<tab>[\w$#.""]+)(?:\s+WHERE\s+(?<w>.+?))?\s+START\s+WITH\s+(?<start>.+?)\s+CONNECT\s+BY\s+(?:NOCYCLE\s+)?(?<child>[\w$#""]+)\s*=\s*PRIOR\s+(?<parent>[\w$#""]+)(?:\s+CONNECT\s+BY\s+(?:NOCYCLE\s+)?[\w$#""]+\s*=\s*PRIOR\s+[\w$#""]+)*\s*$", Opts)

        ''' <summary>The statement-level rewrites (all but the bind markers).</summary>
        Public Function Rewrite(ByVal sql As String) As RewrittenSql
            Dim result As New RewrittenSql With {.Text = If(sql, String.Empty)}

            Dim block As Match = s_immediateBlock.Match(result.Text)
            If block.Success Then
                Dim statements As New List(Of String)
                For Each m As Match In s_immediate.Matches(block.Groups(1).Value)
                    statements.Add(SessionStatement(m.Groups(1).Value.Replace("''", "'")))
                Next
                result.Text = String.Join("; ", statements)
                Return result
            End If

            Dim ret As Match = s_returningBlock.Match(result.Text)
            If Not ret.Success Then ret = s_returning.Match(result.Text)
            If ret.Success Then
                result.Text = ret.Groups("stmt").Value & " RETURNING " & ret.Groups("col").Value
                result.ReturningInto = ret.Groups("out").Value
            End If

            result.Text = s_deleteWithoutFrom.Replace(result.Text, "$1$2DELETE FROM $3")
            result.Text = s_convertCharset.Replace(result.Text, "($1)")
            result.Text = RewriteConnectBy(result.Text)
            Return result
        End Function

        Private Function SessionStatement(ByVal statement As String) As String
            Dim m As Match = s_currentSchema.Match(statement)
            If m.Success Then Return "USE " & m.Groups(1).Value
            m = s_setRole.Match(statement)
            If m.Success Then Return "SET ROLE " & m.Groups(1).Value
            Return statement
        End Function

        ''' <summary>
        ''' Each hierarchical query (the SELECT holding START WITH, up to the parenthesis that closes it)
        ''' becomes WITH RECURSIVE: the START WITH rows, then the rows whose child column equals a found
        ''' row's parent column; the select list and the WHERE filter then apply to the whole tree.
        ''' </summary>
        Private Function RewriteConnectBy(ByVal sql As String) As String
            Dim guard As Integer = 0
            Dim m As Match = s_startWith.Match(sql)
            While m.Success AndAlso guard < 10
                guard += 1
                Dim segStart As Integer = 0
                Dim depth As Integer = 0
                For i As Integer = m.Index - 1 To 0 Step -1
                    If sql(i) = ")"c Then
                        depth += 1
                    ElseIf sql(i) = "("c Then
                        If depth = 0 Then
                            segStart = i + 1
                            Exit For
                        End If
                        depth -= 1
                    End If
                Next
                Dim segEnd As Integer = sql.Length
                depth = 0
                For i As Integer = m.Index To sql.Length - 1
                    If sql(i) = "("c Then
                        depth += 1
                    ElseIf sql(i) = ")"c Then
                        If depth = 0 Then
                            segEnd = i
                            Exit For
                        End If
                        depth -= 1
                    End If
                Next
                Dim segment As String = sql.Substring(segStart, segEnd - segStart)
                Dim q As Match = s_connectBy.Match(segment)
                If Not q.Success Then Exit While
                Dim tab As String = q.Groups("tab").Value
                Dim cte As New StringBuilder()
                cte.Append(" WITH RECURSIVE cb_tree AS (SELECT * FROM ").Append(tab).Append(" WHERE ").Append(q.Groups("start").Value)
                cte.Append(" UNION ALL SELECT cb_child.* FROM ").Append(tab).Append(" cb_child INNER JOIN cb_tree ON cb_child.")
                cte.Append(q.Groups("child").Value).Append(" = cb_tree.").Append(q.Groups("parent").Value).Append(")")
                cte.Append(" SELECT ").Append(q.Groups("cols").Value).Append(" FROM cb_tree")
                If q.Groups("w").Success Then cte.Append(" WHERE ").Append(q.Groups("w").Value)
                cte.Append(" ")
                sql = sql.Substring(0, segStart) & cte.ToString() & sql.Substring(segEnd)
                m = s_startWith.Match(sql)
            End While
            Return sql
        End Function

        ''' <summary>
        ''' Finds the bind markers (:name, : name, :1) outside string literals, quoted names and
        ''' comments, in order of occurrence, and writes each as replacement(occurrence, name). Quotes
        ''' the column name REQUIRE on the way.
        ''' </summary>
        Public Function ReplaceBindMarkers(ByVal sql As String, ByVal names As List(Of String), ByVal replacement As Func(Of Integer, String, String)) As String
            Dim sb As New StringBuilder(sql.Length + 16)
            Dim n As Integer = sql.Length
            Dim i As Integer = 0
            Dim occurrence As Integer = 0
            While i < n
                Dim c As Char = sql(i)
                If c = "'"c OrElse c = """"c OrElse c = "`"c Then
                    Dim j As Integer = i + 1
                    While j < n
                        If sql(j) = c Then
                            If j + 1 < n AndAlso sql(j + 1) = c Then
                                j += 2
                                Continue While
                            End If
                            Exit While
                        End If
                        j += 1
                    End While
                    j = Math.Min(j, n - 1)
                    sb.Append(sql, i, j - i + 1)
                    i = j + 1
                ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                    Dim j As Integer = sql.IndexOf(ControlChars.Lf, i)
                    If j < 0 Then j = n - 1
                    sb.Append(sql, i, j - i + 1)
                    i = j + 1
                ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                    Dim j As Integer = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                    j = If(j < 0, n - 1, j + 1)
                    sb.Append(sql, i, j - i + 1)
                    i = j + 1
                ElseIf c = ":"c AndAlso (i = 0 OrElse Not IsIdentChar(sql(i - 1))) Then
                    Dim j As Integer = i + 1
                    While j < n AndAlso (sql(j) = " "c OrElse sql(j) = ControlChars.Tab)
                        j += 1
                    End While
                    Dim k As Integer = j
                    While k < n AndAlso IsIdentChar(sql(k))
                        k += 1
                    End While
                    If k > j Then
                        Dim name As String = sql.Substring(j, k - j)
                        If names IsNot Nothing Then names.Add(name)
                        sb.Append(replacement(occurrence, name))
                        occurrence += 1
                        i = k
                    Else
                        sb.Append(c)
                        i += 1
                    End If
                ElseIf (Char.IsLetter(c) OrElse c = "_"c) AndAlso (i = 0 OrElse Not (IsIdentChar(sql(i - 1)) OrElse sql(i - 1) = "@"c)) Then
                    Dim k As Integer = i
                    While k < n AndAlso IsIdentChar(sql(k))
                        k += 1
                    End While
                    Dim word As String = sql.Substring(i, k - i)
                    If String.Equals(word, "REQUIRE", StringComparison.OrdinalIgnoreCase) Then
                        sb.Append("""REQUIRE""")
                    Else
                        sb.Append(word)
                    End If
                    i = k
                Else
                    sb.Append(c)
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function

        Private Function IsIdentChar(ByVal c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "$"c OrElse c = "#"c
        End Function

    End Module

End Namespace
