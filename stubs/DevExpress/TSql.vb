' Stand-in for SQL Server's T-SQL dialect: turns the T-SQL that src/ sends into PostgreSQL, and gives
' commands (in place of SqlCommand) that run it on PostgreSQL through Npgsql.
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes

Namespace SqlServerStandIn

    ''' <summary>
    ''' A small T-SQL to PostgreSQL rewrite covering the constructs src/ sends: [brackets], TOP n,
    ''' WITH (NOLOCK), dbo., N'..', {ts '..'}, alias = expr, EXEC sp args, CONVERT, CAST types,
    ''' DATEADD/DATEDIFF/DATEPART units and dates, ISNULL, LIKE (case-insensitive as on SQL Server),
    ''' '' in a UNION, UPDATE ... SET x.col / FROM the target JOIN ..., and the output names of the
    ''' outermost select list (kept in the case written). Unbracketed names are left for PostgreSQL
    ''' to fold to lower case. The T-SQL built-ins themselves (GETDATE, DATEADD, string +, ...) are
    ''' PostgreSQL functions and operators in TSqlBuiltins.sql.
    ''' </summary>
    Public Class TSql

        Private Enum K
            Ws
            Str
            Word
            Bracket
            Quoted
            Num
            Param
            Op
        End Enum

        Private Class Tok
            Public Kind As K
            Public Text As String
            Public KeepCase As Boolean
            Public Sub New(kind As K, text As String)
                Me.Kind = kind
                Me.Text = text
            End Sub
            ''' <summary>The identifier as written, without brackets.</summary>
            Public ReadOnly Property Name As String
                Get
                    If Kind = K.Bracket OrElse Kind = K.Quoted Then Return Text.Substring(1, Text.Length - 2)
                    Return Text
                End Get
            End Property
            Public Function IsWord(w As String) As Boolean
                Return Kind = K.Word AndAlso String.Equals(Text, w, StringComparison.OrdinalIgnoreCase)
            End Function
            Public Function IsOp(o As String) As Boolean
                Return Kind = K.Op AndAlso Text = o
            End Function
            Public ReadOnly Property IsIdent As Boolean
                Get
                    Return Kind = K.Bracket OrElse Kind = K.Quoted OrElse (Kind = K.Word AndAlso Not Keywords.Contains(Text.ToUpperInvariant()))
                End Get
            End Property
        End Class

        Private Shared ReadOnly Keywords As New HashSet(Of String)(
            ("SELECT FROM WHERE GROUP BY HAVING ORDER UNION ALL DISTINCT TOP AS ON JOIN INNER LEFT RIGHT OUTER FULL CROSS " &
             "AND OR NOT IN IS NULL LIKE ILIKE BETWEEN EXISTS CASE WHEN THEN ELSE END ASC DESC INTO VALUES SET UPDATE DELETE " &
             "INSERT WITH EXCEPT INTERSECT LIMIT").Split(" "c))

        Private Shared ReadOnly ListEnders As New HashSet(Of String)(
            "FROM INTO WHERE GROUP HAVING ORDER UNION EXCEPT INTERSECT LIMIT".Split(" "c))

        Private Shared ReadOnly TypeMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"datetime", "timestamp"}, {"smalldatetime", "timestamp"}, {"datetime2", "timestamp"}, {"date", "date"},
            {"time", "time"}, {"int", "integer"}, {"integer", "integer"}, {"bigint", "bigint"}, {"smallint", "smallint"},
            {"tinyint", "smallint"}, {"decimal", "numeric"}, {"numeric", "numeric"}, {"money", "numeric"},
            {"smallmoney", "numeric"}, {"float", "double precision"}, {"real", "real"}, {"uniqueidentifier", "uuid"},
            {"varchar", "varchar"}, {"nvarchar", "varchar"}, {"char", "varchar"}, {"nchar", "varchar"},
            {"text", "text"}, {"ntext", "text"}, {"bit", "boolean"}}

        Private Shared ReadOnly DateFunctions As New HashSet(Of String)(
            "DATEADD DATEDIFF DATEPART DATENAME".Split(" "c), StringComparer.OrdinalIgnoreCase)

#Region "Rewrite"

        Public Shared Function Rewrite(sql As String) As String
            If String.IsNullOrEmpty(sql) Then Return sql
            Dim t = Tokenize(sql)
            t = LocalRewrites(t)
            t = RewriteConvert(t)
            t = RewriteExec(t)
            RewriteSelects(t)
            RewriteUpdateSet(t)
            Dim sb As New StringBuilder
            For Each x In t
                If x.Kind = K.Bracket Then
                    sb.Append(""""c).Append(If(x.KeepCase, x.Name, x.Name.ToLowerInvariant()).Replace("""", """""")).Append(""""c)
                Else
                    sb.Append(x.Text)
                End If
            Next
            Return sb.ToString()
        End Function

        Private Shared Function Tokenize(s As String) As List(Of Tok)
            Dim r As New List(Of Tok)
            Dim i = 0
            While i < s.Length
                Dim c = s(i)
                Dim j = i + 1
                If Char.IsWhiteSpace(c) Then
                    While j < s.Length AndAlso Char.IsWhiteSpace(s(j))
                        j += 1
                    End While
                    r.Add(New Tok(K.Ws, s.Substring(i, j - i)))
                ElseIf c = "-"c AndAlso j < s.Length AndAlso s(j) = "-"c Then
                    While j < s.Length AndAlso s(j) <> vbLf
                        j += 1
                    End While
                    r.Add(New Tok(K.Ws, " "))
                ElseIf c = "/"c AndAlso j < s.Length AndAlso s(j) = "*"c Then
                    Dim e = s.IndexOf("*/", j + 1, StringComparison.Ordinal)
                    j = If(e < 0, s.Length, e + 2)
                    r.Add(New Tok(K.Ws, " "))
                ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < s.Length AndAlso s(j) = "'"c AndAlso
                                        (i = 0 OrElse Not (Char.IsLetterOrDigit(s(i - 1)) OrElse s(i - 1) = "_"c))) Then
                    Dim start = If(c = "'"c, i, i + 1)
                    j = start + 1
                    While j < s.Length
                        If s(j) = "'"c Then
                            If j + 1 < s.Length AndAlso s(j + 1) = "'"c Then
                                j += 2
                                Continue While
                            End If
                            Exit While
                        End If
                        j += 1
                    End While
                    j = Math.Min(j + 1, s.Length)
                    r.Add(New Tok(K.Str, s.Substring(start, j - start)))
                ElseIf c = "["c Then
                    While j < s.Length AndAlso s(j) <> "]"c
                        j += 1
                    End While
                    j = Math.Min(j + 1, s.Length)
                    r.Add(New Tok(K.Bracket, "[" & s.Substring(i + 1, Math.Max(0, j - i - 2)) & "]"))
                ElseIf c = """"c Then
                    While j < s.Length AndAlso s(j) <> """"c
                        j += 1
                    End While
                    j = Math.Min(j + 1, s.Length)
                    r.Add(New Tok(K.Quoted, s.Substring(i, j - i)))
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso j < s.Length AndAlso Char.IsDigit(s(j))) Then
                    While j < s.Length AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c)
                        j += 1
                    End While
                    r.Add(New Tok(K.Num, s.Substring(i, j - i)))
                ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "@"c Then
                    While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "_"c OrElse s(j) = "@"c OrElse s(j) = "#"c OrElse s(j) = "$"c)
                        j += 1
                    End While
                    r.Add(New Tok(If(c = "@"c, K.Param, K.Word), s.Substring(i, j - i)))
                Else
                    Dim two = If(j < s.Length, s.Substring(i, 2), "")
                    If two = "<>" OrElse two = "!=" OrElse two = ">=" OrElse two = "<=" OrElse two = "||" OrElse two = "::" Then j += 1
                    r.Add(New Tok(K.Op, s.Substring(i, j - i)))
                End If
                i = j
            End While
            Return r
        End Function

        ''' <summary>Index of the next token that is not white space, or -1.</summary>
        Private Shared Function NextSig(t As List(Of Tok), i As Integer) As Integer
            For j = i + 1 To t.Count - 1
                If t(j).Kind <> K.Ws Then Return j
            Next
            Return -1
        End Function

        Private Shared Function PrevSig(t As List(Of Tok), i As Integer) As Integer
            For j = i - 1 To 0 Step -1
                If t(j).Kind <> K.Ws Then Return j
            Next
            Return -1
        End Function

        Private Shared Function Sig(t As List(Of Tok), i As Integer) As Tok
            If i < 0 OrElse i >= t.Count Then Return New Tok(K.Ws, "")
            Return t(i)
        End Function

        ''' <summary>Index of the parenthesis closing the one at i.</summary>
        Private Shared Function Closing(t As List(Of Tok), i As Integer) As Integer
            Dim d = 0
            For j = i To t.Count - 1
                If t(j).IsOp("(") Then d += 1
                If t(j).IsOp(")") Then
                    d -= 1
                    If d = 0 Then Return j
                End If
            Next
            Return t.Count - 1
        End Function

        ''' <summary>ODBC escapes, WITH (NOLOCK), dbo., ISNULL, LIKE and the unit of the date functions.</summary>
        Private Shared Function LocalRewrites(t As List(Of Tok)) As List(Of Tok)
            Dim r As New List(Of Tok)
            Dim i = 0
            While i < t.Count
                Dim x = t(i)
                Dim n1 = NextSig(t, i)
                If x.IsOp("{") Then
                    ' {ts 'yyyy-MM-dd HH:mm:ss'} / {d '...'} / {t '...'}
                    Dim n2 = NextSig(t, n1)
                    Dim n3 = NextSig(t, n2)
                    If n1 > 0 AndAlso n2 > 0 AndAlso n3 > 0 AndAlso Sig(t, n2).Kind = K.Str AndAlso Sig(t, n3).IsOp("}") Then
                        Dim typ = t(n1).Text.ToLowerInvariant()
                        typ = If(typ = "d", "date", If(typ = "t", "time", "timestamp"))
                        r.AddRange(CallOf("CAST", {t(n2)}, " AS " & typ))
                        i = n3 + 1
                        Continue While
                    End If
                ElseIf x.IsWord("WITH") AndAlso Sig(t, n1).IsOp("(") AndAlso Sig(t, NextSig(t, n1)).IsWord("NOLOCK") Then
                    ' The NOLOCK hint is dropped outright. On SQL Server it reads rows that are
                    ' not yet committed, while the rewritten query runs under PostgreSQL's normal
                    ' isolation, which never shows uncommitted data.
                    i = Closing(t, n1) + 1
                    Continue While
                ElseIf (x.Kind = K.Word OrElse x.Kind = K.Bracket) AndAlso x.Name.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso
                       Sig(t, n1).IsOp(".") AndAlso Sig(t, PrevSig(t, i)).Text <> "." Then
                    i = n1 + 1
                    While i < t.Count AndAlso t(i).Kind = K.Ws
                        i += 1
                    End While
                    Continue While
                ElseIf x.IsWord("ISNULL") AndAlso Sig(t, n1).IsOp("(") Then
                    ' SQL Server's ISNULL takes exactly two arguments and gives the type of the
                    ' first one. COALESCE instead resolves a common type from all its arguments,
                    ' so a result here can come back in a different type than SQL Server would
                    ' give.
                    r.Add(New Tok(K.Word, "COALESCE"))
                    i += 1
                    Continue While
                ElseIf x.IsWord("LIKE") Then
                    ' ILIKE is case-insensitive whatever the data. SQL Server's LIKE follows the
                    ' column's collation, so under a case-sensitive collation it would match fewer
                    ' rows than this rewrite does.
                    r.Add(New Tok(K.Word, "ILIKE"))
                    i += 1
                    Continue While
                ElseIf x.Kind = K.Word AndAlso DateFunctions.Contains(x.Text) AndAlso Sig(t, n1).IsOp("(") Then
                    Dim u = NextSig(t, n1)
                    If u > 0 AndAlso (t(u).Kind = K.Word OrElse t(u).Kind = K.Bracket) Then
                        For j = i To u - 1
                            r.Add(t(j))
                        Next
                        r.Add(New Tok(K.Str, "'" & t(u).Name.ToLowerInvariant() & "'"))
                        i = u + 1
                        Continue While
                    End If
                End If
                r.Add(x)
                i += 1
            End While
            Return r
        End Function

        ''' <summary>
        ''' CONVERT(type, x) and CAST(x AS type): T-SQL type names become PostgreSQL ones. A character
        ''' type with a style, CONVERT(varchar, date, 103), calls tsql_convert_varchar(x, style).
        ''' </summary>
        Private Shared Function RewriteConvert(t As List(Of Tok)) As List(Of Tok)
            For i = t.Count - 1 To 0 Step -1
                Dim n1 = NextSig(t, i)
                If t(i).IsWord("CONVERT") AndAlso Sig(t, n1).IsOp("(") Then
                    Dim close = Closing(t, n1)
                    Dim args = SplitArgs(t, n1 + 1, close)
                    If args.Count < 2 Then Continue For
                    Dim typeToks = Trimmed(t, args(0).Item1, args(0).Item2)
                    If typeToks.Count = 0 Then Continue For
                    Dim typeName = typeToks(0).Name
                    Dim pgType As String = Nothing
                    If Not TypeMap.TryGetValue(typeName, pgType) Then pgType = typeName
                    If typeToks.Count > 1 AndAlso pgType = "numeric" Then pgType = String.Concat(typeToks.Select(Function(x) x.Text)).Replace(typeName, "numeric")
                    Dim expr = t.GetRange(args(1).Item1, args(1).Item2 - args(1).Item1)
                    ' The style argument is kept only for a character target. For any other target
                    ' it is dropped: CONVERT(datetime, '31/01/2020', 103) becomes a plain CAST
                    ' that PostgreSQL parses by its own date settings. SQL Server would instead
                    ' read that string with style 103.
                    Dim repl = If(args.Count > 2 AndAlso (pgType = "varchar" OrElse pgType = "text"),
                                  CallOf("tsql_convert_varchar", expr, ",", t.GetRange(args(2).Item1, args(2).Item2 - args(2).Item1)),
                                  CallOf("CAST", expr, " AS " & pgType))
                    t.RemoveRange(i, close - i + 1)
                    t.InsertRange(i, repl)
                ElseIf (t(i).IsWord("DATEADD") OrElse t(i).IsWord("DATEDIFF")) AndAlso Sig(t, n1).IsOp("(") Then
                    ' a date written as a string or as T-SQL's day number (0 = 1900-01-01)
                    Dim args = SplitArgs(t, n1 + 1, Closing(t, n1))
                    For a = args.Count - 1 To If(t(i).IsWord("DATEADD"), 2, 1) Step -1
                        Dim one = Trimmed(t, args(a).Item1, args(a).Item2)
                        If one.Count <> 1 OrElse (one(0).Kind <> K.Str AndAlso one(0).Kind <> K.Num) Then Continue For
                        Dim at = t.IndexOf(one(0), args(a).Item1)
                        t.RemoveAt(at)
                        t.InsertRange(at, If(one(0).Kind = K.Num, CallOf("tsql_daynumber", one), CallOf("CAST", one, " AS timestamp")))
                    Next
                ElseIf t(i).IsWord("CAST") AndAlso Sig(t, n1).IsOp("(") Then
                    Dim close = Closing(t, n1)
                    Dim asAt = -1
                    Dim d = 0
                    For j = n1 + 1 To close - 1
                        If t(j).IsOp("(") Then d += 1
                        If t(j).IsOp(")") Then d -= 1
                        If d = 0 AndAlso t(j).IsWord("AS") Then asAt = j
                    Next
                    Dim ty = NextSig(t, asAt)
                    Dim pgType As String = Nothing
                    If asAt > 0 AndAlso ty > 0 AndAlso TypeMap.TryGetValue(t(ty).Name, pgType) Then
                        t(ty) = New Tok(K.Word, pgType)
                    End If
                End If
            Next
            Return t
        End Function

        ''' <summary>Argument ranges (start inclusive, end exclusive) between from and the closing parenthesis.</summary>
        Private Shared Function SplitArgs(t As List(Of Tok), from As Integer, close As Integer) As List(Of Tuple(Of Integer, Integer))
            Dim r As New List(Of Tuple(Of Integer, Integer))
            Dim d = 0
            Dim start = from
            For j = from To close - 1
                If t(j).IsOp("(") Then d += 1
                If t(j).IsOp(")") Then d -= 1
                If d = 0 AndAlso t(j).IsOp(",") Then
                    r.Add(Tuple.Create(start, j))
                    start = j + 1
                End If
            Next
            r.Add(Tuple.Create(start, close))
            Return r
        End Function

        Private Shared Function Trimmed(t As List(Of Tok), a As Integer, b As Integer) As List(Of Tok)
            Return t.GetRange(a, b - a).Where(Function(x) x.Kind <> K.Ws).ToList()
        End Function

        ''' <summary>name(parts): each part a token list or a piece of text.</summary>
        Private Shared Function CallOf(name As String, ParamArray parts As Object()) As List(Of Tok)
            Dim r As New List(Of Tok) From {New Tok(K.Word, name), New Tok(K.Op, "(")}
            For Each p In parts
                If TypeOf p Is String Then r.Add(New Tok(K.Word, CStr(p))) Else r.AddRange(DirectCast(p, IEnumerable(Of Tok)))
            Next
            r.Add(New Tok(K.Op, ")"))
            Return r
        End Function

        ''' <summary>EXEC[UTE] name args  ->  SELECT * FROM name(args)</summary>
        Private Shared Function RewriteExec(t As List(Of Tok)) As List(Of Tok)
            Dim first = NextSig(t, -1)
            If first < 0 OrElse Not (t(first).IsWord("EXEC") OrElse t(first).IsWord("EXECUTE")) Then Return t
            Dim nameAt = NextSig(t, first)
            If nameAt < 0 Then Return t
            Dim lastAt = t.Count - 1
            While lastAt > nameAt AndAlso (t(lastAt).Kind = K.Ws OrElse t(lastAt).IsOp(";"))
                lastAt -= 1
            End While
            Dim r As New List(Of Tok)
            r.AddRange(t.GetRange(0, first))
            r.Add(New Tok(K.Word, "SELECT * FROM "))
            r.Add(t(nameAt))
            r.Add(New Tok(K.Op, "("))
            If lastAt > nameAt Then r.AddRange(t.GetRange(nameAt + 1, lastAt - nameAt))
            r.Add(New Tok(K.Op, ")"))
            Return r
        End Function

        ''' <summary>
        ''' Select lists: TOP n becomes LIMIT n; "alias = expr" becomes "expr AS alias"; '' in a UNION
        ''' branch becomes NULL (SQL Server turns it into the branch's type, 0 for a number); the
        ''' outermost list names its columns in the case written ("ClientGUID", not clientguid), and
        ''' ORDER BY there finds them.
        ''' </summary>
        Private Shared Sub RewriteSelects(t As List(Of Tok))
            For i = t.Count - 1 To 0 Step -1
                If Not t(i).IsWord("SELECT") Then Continue For
                ' depth of this SELECT and the extent of its parenthesised scope
                Dim depth = 0
                Dim scopeStart = 0
                For j = i - 1 To 0 Step -1
                    If t(j).IsOp(")") Then depth -= 1
                    If t(j).IsOp("(") Then
                        If depth = 0 Then
                            scopeStart = j + 1
                            Exit For
                        End If
                        depth += 1
                    End If
                Next
                Dim outer = (scopeStart = 0)
                Dim scopeEnd = t.Count
                Dim d = 0
                For j = i To t.Count - 1
                    If t(j).IsOp("(") Then d += 1
                    If t(j).IsOp(")") Then
                        If d = 0 Then
                            scopeEnd = j
                            Exit For
                        End If
                        d -= 1
                    End If
                    If d = 0 AndAlso t(j).IsOp(";") Then
                        scopeEnd = j
                        Exit For
                    End If
                Next
                ' the list
                Dim p = NextSig(t, i)
                If Sig(t, p).IsWord("DISTINCT") OrElse Sig(t, p).IsWord("ALL") Then p = NextSig(t, p)
                Dim topFrom = -1, topTo = -1
                Dim topValue As String = Nothing
                If Sig(t, p).IsWord("TOP") Then
                    topFrom = p
                    Dim v = NextSig(t, p)
                    If Sig(t, v).IsOp("(") Then
                        Dim c = Closing(t, v)
                        topValue = String.Concat(t.GetRange(v + 1, c - v - 1).Select(Function(x) x.Text)).Trim()
                        topTo = c
                    Else
                        topValue = Sig(t, v).Text
                        topTo = v
                    End If
                    p = NextSig(t, topTo)
                End If
                If p < 0 Then Continue For
                Dim listStart = p
                Dim listEnd = scopeEnd
                d = 0
                For j = listStart To scopeEnd - 1
                    If t(j).IsOp("(") Then d += 1
                    If t(j).IsOp(")") Then d -= 1
                    If d = 0 AndAlso t(j).Kind = K.Word AndAlso ListEnders.Contains(t(j).Text.ToUpperInvariant()) Then
                        listEnd = j
                        Exit For
                    End If
                Next
                Dim inUnion = False
                d = 0
                For j = scopeStart To scopeEnd - 1
                    If t(j).IsOp("(") Then d += 1
                    If t(j).IsOp(")") Then d -= 1
                    If d = 0 AndAlso t(j).IsWord("UNION") Then inUnion = True
                Next

                Dim items = SplitArgs(t, listStart, listEnd)
                Dim aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Dim edits As New List(Of Tuple(Of Integer, Integer, List(Of Tok)))
                For Each it In items
                    Dim sigIdx = Enumerable.Range(it.Item1, it.Item2 - it.Item1).Where(Function(j) t(j).Kind <> K.Ws).ToList()
                    If sigIdx.Count = 0 Then Continue For
                    Dim repl As List(Of Tok) = Nothing
                    Dim aliasTok As Tok = Nothing
                    Dim a = t(sigIdx(0))
                    If sigIdx.Count >= 3 AndAlso (a.Kind = K.Bracket OrElse (a.Kind = K.Word AndAlso a.IsIdent)) AndAlso t(sigIdx(1)).IsOp("=") Then
                        ' alias = expr
                        repl = t.GetRange(sigIdx(2), sigIdx.Last() - sigIdx(2) + 1)
                        repl.Add(New Tok(K.Ws, " "))
                        repl.Add(New Tok(K.Word, "AS"))
                        repl.Add(New Tok(K.Ws, " "))
                        aliasTok = a
                        repl.Add(aliasTok)
                    Else
                        repl = t.GetRange(sigIdx(0), sigIdx.Last() - sigIdx(0) + 1)
                        Dim last = t(sigIdx.Last())
                        Dim prev = If(sigIdx.Count > 1, t(sigIdx(sigIdx.Count - 2)), Nothing)
                        If prev IsNot Nothing AndAlso last.IsIdent AndAlso Not prev.IsOp(".") AndAlso
                           (prev.IsWord("AS") OrElse prev.IsOp(")") OrElse prev.IsIdent OrElse prev.Kind = K.Str OrElse prev.Kind = K.Num OrElse prev.IsWord("NULL") OrElse prev.IsWord("END")) Then
                            aliasTok = last
                        End If
                    End If
                    If inUnion AndAlso repl.Count > 0 AndAlso repl(0).Kind = K.Str AndAlso repl(0).Text = "''" AndAlso
                       (repl.Count = 1 OrElse repl.Skip(1).All(Function(x) x.Kind = K.Ws OrElse x.IsWord("AS") OrElse x Is aliasTok)) Then
                        repl(0) = New Tok(K.Word, "NULL")
                    End If
                    If outer Then
                        If aliasTok IsNot Nothing Then
                            Dim q = New Tok(K.Bracket, "[" & aliasTok.Name & "]") With {.KeepCase = True}
                            repl(repl.IndexOf(aliasTok)) = q
                            aliases(aliasTok.Name) = aliasTok.Name
                        ElseIf repl.Last().IsIdent AndAlso repl.Where(Function(x) x.Kind <> K.Ws).All(Function(x) x.IsIdent OrElse x.IsOp(".")) Then
                            ' a plain column: name the output as written
                            Dim nm = repl.Last().Name
                            repl.Add(New Tok(K.Ws, " "))
                            repl.Add(New Tok(K.Word, "AS"))
                            repl.Add(New Tok(K.Ws, " "))
                            repl.Add(New Tok(K.Bracket, "[" & nm & "]") With {.KeepCase = True})
                        End If
                    End If
                    edits.Add(Tuple.Create(sigIdx(0), sigIdx.Last(), repl))
                Next

                If outer AndAlso aliases.Count > 0 Then
                    ' ORDER BY alias at this level
                    Dim orderAt = -1
                    d = 0
                    For j = listEnd To scopeEnd - 1
                        If t(j).IsOp("(") Then d += 1
                        If t(j).IsOp(")") Then d -= 1
                        If d = 0 AndAlso t(j).IsWord("ORDER") Then orderAt = j
                    Next
                    If orderAt >= 0 Then
                        d = 0
                        For j = orderAt To scopeEnd - 1
                            If t(j).IsOp("(") Then d += 1
                            If t(j).IsOp(")") Then d -= 1
                            If d = 0 AndAlso t(j).IsIdent AndAlso aliases.ContainsKey(t(j).Name) AndAlso
                               Not Sig(t, PrevSig(t, j)).IsOp(".") AndAlso Not Sig(t, NextSig(t, j)).IsOp(".") AndAlso Not Sig(t, NextSig(t, j)).IsOp("(") Then
                                t(j) = New Tok(K.Bracket, "[" & aliases(t(j).Name) & "]") With {.KeepCase = True}
                            End If
                        Next
                    End If
                End If
                If topValue IsNot Nothing Then
                    t.Insert(scopeEnd, New Tok(K.Word, " LIMIT " & topValue & " "))
                End If
                For e = edits.Count - 1 To 0 Step -1
                    t.RemoveRange(edits(e).Item1, edits(e).Item2 - edits(e).Item1 + 1)
                    t.InsertRange(edits(e).Item1, edits(e).Item3)
                Next
                If topFrom >= 0 Then t.RemoveRange(topFrom, topTo - topFrom + 1)
            Next
        End Sub

        ''' <summary>
        ''' UPDATE t SET t.col = ... : PostgreSQL takes the SET column unqualified. UPDATE a SET ... FROM
        ''' t a JOIN x ...: PostgreSQL joins the target to the FROM list itself, so the target is named
        ''' apart and tied to the FROM row of the same table (UPDATE t AS tsql_target ... WHERE
        ''' tsql_target.ctid = a.ctid AND ...).
        ''' </summary>
        Private Shared Sub RewriteUpdateSet(t As List(Of Tok))
            Dim first = NextSig(t, -1)
            If first < 0 OrElse Not t(first).IsWord("UPDATE") Then Return
            Dim target = NextSig(t, first)
            Dim setAt = NextSig(t, target)
            If Not Sig(t, setAt).IsWord("SET") Then Return
            ' SET list: strip "x." before each assigned column
            Dim d = 0
            Dim fromAt = -1
            Dim expectCol = True
            Dim j = setAt + 1
            While j < t.Count
                Dim x = t(j)
                If x.IsOp("(") Then d += 1
                If x.IsOp(")") Then d -= 1
                If d = 0 AndAlso (x.IsWord("FROM") OrElse x.IsWord("WHERE")) Then
                    If x.IsWord("FROM") Then fromAt = j
                    Exit While
                End If
                If d = 0 AndAlso x.IsOp(",") Then expectCol = True
                If expectCol AndAlso x.IsIdent Then
                    Dim dot = NextSig(t, j)
                    If Sig(t, dot).IsOp(".") Then
                        t.RemoveRange(j, dot - j + 1)
                        Continue While
                    End If
                    expectCol = False
                End If
                j += 1
            End While
            If fromAt < 0 Then Return
            ' FROM <table> [[AS] alias] ... naming the target: the FROM list stays whole and the target
            ' row is that FROM row (same ctid).
            Dim tbl = NextSig(t, fromAt)
            Dim aliasAt = NextSig(t, tbl)
            If Sig(t, aliasAt).IsWord("AS") Then aliasAt = NextSig(t, aliasAt)
            If Not Sig(t, aliasAt).IsIdent Then aliasAt = -1
            Dim targetName = t(target).Name
            If Not (t(tbl).Name.Equals(targetName, StringComparison.OrdinalIgnoreCase) OrElse
                    (aliasAt >= 0 AndAlso t(aliasAt).Name.Equals(targetName, StringComparison.OrdinalIgnoreCase))) Then Return
            Dim whereAt = -1
            d = 0
            For j = fromAt To t.Count - 1
                If t(j).IsOp("(") Then d += 1
                If t(j).IsOp(")") Then d -= 1
                If d = 0 AndAlso t(j).IsWord("WHERE") Then whereAt = j
            Next
            Dim link = "tsql_target.ctid = " & t(If(aliasAt >= 0, aliasAt, tbl)).Text & ".ctid"
            If whereAt < 0 Then
                t.Add(New Tok(K.Word, " WHERE " & link))
            Else
                t.Add(New Tok(K.Op, ")"))
                t.Insert(whereAt + 1, New Tok(K.Op, "("))
                t.Insert(whereAt + 1, New Tok(K.Word, " " & link & " AND "))
            End If
            t(target) = New Tok(K.Word, t(tbl).Text & " AS tsql_target")
        End Sub

#End Region

#Region "Commands"

        ''' <summary>A command on a new connection; its T-SQL text is rewritten when it runs.</summary>
        Public Shared Function CreateCommand(connectionString As String) As IDbCommand
            Return New TSqlCommand(New NpgsqlConnection(connectionString))
        End Function

        ''' <summary>
        ''' The identifiers of T-SQL text by their lower-case form, as written (first spelling with a
        ''' capital letter): a column PostgreSQL reports in lower case gets its name back from them.
        ''' </summary>
        Friend Shared Function NamesAsWritten(sql As String) As Dictionary(Of String, String)
            Dim r As New Dictionary(Of String, String)
            For Each x In Tokenize(If(sql, ""))
                If x.Kind = K.Word OrElse x.Kind = K.Bracket OrElse x.Kind = K.Quoted Then
                    Dim n = x.Name
                    If n <> n.ToLowerInvariant() AndAlso Not r.ContainsKey(n.ToLowerInvariant()) Then r.Add(n.ToLowerInvariant(), n)
                End If
            Next
            Return r
        End Function

        ''' <summary>
        ''' String parameter values are sent untyped, as SQL Server converts them to the column's
        ''' type (a date, a uniqueidentifier).
        ''' </summary>
        Public Shared Sub PrepareParameters(parameters As NpgsqlParameterCollection)
            For Each p As NpgsqlParameter In parameters
                If TypeOf p.Value Is String OrElse p.Value Is Nothing OrElse p.Value Is DBNull.Value Then
                    p.NpgsqlDbType = NpgsqlDbType.Unknown
                End If
            Next
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Stand-in for SqlCommand: an NpgsqlCommand on its own connection. The connection opens on
    ''' execute when the caller has not opened it (and then closes again, or with the reader).
    ''' </summary>
    Public Class TSqlCommand
        Implements IDbCommand

        Private ReadOnly _cmd As NpgsqlCommand
        Private _text As String = ""

        Public Sub New(connection As NpgsqlConnection)
            _cmd = New NpgsqlCommand() With {.Connection = connection}
        End Sub

        Public Property CommandText As String Implements IDbCommand.CommandText
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value
            End Set
        End Property

        Public Property CommandTimeout As Integer Implements IDbCommand.CommandTimeout
            Get
                Return _cmd.CommandTimeout
            End Get
            Set(value As Integer)
                _cmd.CommandTimeout = value
            End Set
        End Property

        ''' <summary>Text only: stored procedures are called as EXEC text.</summary>
        Public Property CommandType As CommandType = System.Data.CommandType.Text Implements IDbCommand.CommandType

        Public Property Connection As IDbConnection Implements IDbCommand.Connection
            Get
                Return _cmd.Connection
            End Get
            Set(value As IDbConnection)
                _cmd.Connection = CType(value, NpgsqlConnection)
            End Set
        End Property

        ''' <summary>NpgsqlParameterCollection, so AddWithValue works too.</summary>
        Public ReadOnly Property Parameters As NpgsqlParameterCollection
            Get
                Return _cmd.Parameters
            End Get
        End Property

        Private ReadOnly Property IDbCommand_Parameters As IDataParameterCollection Implements IDbCommand.Parameters
            Get
                Return _cmd.Parameters
            End Get
        End Property

        Public Property Transaction As IDbTransaction Implements IDbCommand.Transaction
            Get
                Return _cmd.Transaction
            End Get
            Set(value As IDbTransaction)
                _cmd.Transaction = CType(value, NpgsqlTransaction)
            End Set
        End Property

        Public Property UpdatedRowSource As UpdateRowSource Implements IDbCommand.UpdatedRowSource
            Get
                Return _cmd.UpdatedRowSource
            End Get
            Set(value As UpdateRowSource)
                _cmd.UpdatedRowSource = value
            End Set
        End Property

        Public Sub Cancel() Implements IDbCommand.Cancel
            _cmd.Cancel()
        End Sub

        ''' <summary>
        ''' Does nothing in this stub. SqlCommand.Prepare creates a prepared statement on the
        ''' server.
        ''' </summary>
        Public Sub Prepare() Implements IDbCommand.Prepare
        End Sub

        Public Function CreateParameter() As IDbDataParameter Implements IDbCommand.CreateParameter
            Return _cmd.CreateParameter()
        End Function

        ''' <summary>Rewrites the text and opens the connection if needed; True when it opened it.</summary>
        Private Function Ready() As Boolean
            ' The text is rewritten and sent as T-SQL text whatever CommandType holds. SqlCommand
            ' with CommandType.StoredProcedure treats CommandText as a procedure name, but here
            ' setting that value changes nothing.
            _cmd.CommandText = TSql.Rewrite(_text)
            TSql.PrepareParameters(_cmd.Parameters)
            ' A closed connection is opened here, and the caller's method closes it again
            ' afterwards. SqlCommand's Execute methods throw InvalidOperationException when the
            ' connection is not open.
            If _cmd.Connection.State = ConnectionState.Open Then Return False
            _cmd.Connection.Open()
            Return True
        End Function

        Public Function ExecuteNonQuery() As Integer Implements IDbCommand.ExecuteNonQuery
            Dim opened = Ready()
            Try
                Return _cmd.ExecuteNonQuery()
            Finally
                If opened Then _cmd.Connection.Close()
            End Try
        End Function

        Public Function ExecuteReader() As IDataReader Implements IDbCommand.ExecuteReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function

        Public Function ExecuteReader(behavior As CommandBehavior) As IDataReader Implements IDbCommand.ExecuteReader
            Dim opened = Ready()
            Try
                ' When the connection was opened by this call, CloseConnection is added. Closing
                ' or disposing the returned reader then closes the connection, which would
                ' otherwise stay open. If the reader cannot be created, the Catch closes the
                ' connection and rethrows.
                Return New TSqlDataReader(_cmd.ExecuteReader(If(opened, behavior Or CommandBehavior.CloseConnection, behavior)), TSql.NamesAsWritten(_text))
            Catch
                If opened Then _cmd.Connection.Close()
                Throw
            End Try
        End Function

        Public Function ExecuteScalar() As Object Implements IDbCommand.ExecuteScalar
            Dim opened = Ready()
            Try
                Return _cmd.ExecuteScalar()
            Finally
                If opened Then _cmd.Connection.Close()
            End Try
        End Function

        ''' <summary>
        ''' Disposing the command here also disposes its connection, including one assigned through
        ''' Connection. SqlCommand.Dispose leaves its connection untouched.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dim conn = _cmd.Connection
            _cmd.Dispose()
            If conn IsNot Nothing Then conn.Dispose()
        End Sub

    End Class

    ''' <summary>
    ''' The rows of a TSqlCommand. Column names PostgreSQL reports in lower case (it folds unquoted
    ''' names) come back as the T-SQL text wrote them, as SQL Server reports them: X.* of
    ''' "SELECT X.* FROM (SELECT a.AppointmentGUID ...) X" gives AppointmentGUID, not appointmentguid.
    ''' </summary>
    Friend Class TSqlDataReader
        Implements IDataReader

        Private ReadOnly _r As NpgsqlDataReader
        Private ReadOnly _names As Dictionary(Of String, String)
        Private ReadOnly _bit As Boolean()

        Public Sub New(reader As NpgsqlDataReader, names As Dictionary(Of String, String))
            _r = reader
            _names = names
            ReDim _bit(Math.Max(reader.FieldCount, 1) - 1)
            Dim bits = BitColumns()
            For i = 0 To reader.FieldCount - 1
                ' A column counts as bit only if it is an integer column whose lower-cased name
                ' equals the mapping field of some Boolean persistent member in
                ' XPDictionary.Default. An integer column with any other name stays integer.
                ' SqlDataReader reports every bit column as Boolean by its type, whatever its
                ' name.
                _bit(i) = reader.GetFieldType(i) Is GetType(Integer) AndAlso bits.Contains(reader.GetName(i).ToLowerInvariant())
            Next
        End Sub

        ''' <summary>
        ''' The columns of the persistent classes' Boolean members: bit columns on SQL Server, which
        ''' reports them as Boolean (stored here as integer 0/1).
        ''' </summary>
        Private Shared Function BitColumns() As HashSet(Of String)
            Dim r As New HashSet(Of String)
            For Each ci As DevExpress.Xpo.Metadata.XPClassInfo In DevExpress.Xpo.Metadata.XPDictionary.Default.Classes
                For Each m As DevExpress.Xpo.Metadata.XPMemberInfo In ci.PersistentProperties
                    If m.MemberType Is GetType(Boolean) Then r.Add(m.MappingField.ToLowerInvariant())
                Next
            Next
            Return r
        End Function

        ''' <summary>A bit column's value as SQL Server gives it: Boolean.</summary>
        Private Function Bit(i As Integer, v As Object) As Object
            ' A flagged value is returned as Boolean, nonzero giving True, and DBNull passes
            ' through unchanged. Item, GetValue, GetValues and GetBoolean all go through this, so
            ' they agree with GetFieldType.
            If _bit(i) AndAlso v IsNot DBNull.Value Then Return Convert.ToInt32(v) <> 0
            Return v
        End Function

        Public Function GetName(i As Integer) As String Implements IDataRecord.GetName
            Dim n = _r.GetName(i)
            Dim written As String = Nothing
            ' Only an all-lower-case name is mapped back, using the spelling collected from the
            ' command text. A name PostgreSQL already reports with capitals, such as a quoted
            ' alias, is returned as it is.
            If n = n.ToLowerInvariant() AndAlso _names.TryGetValue(n, written) Then Return written
            Return n
        End Function

        Public Function GetSchemaTable() As DataTable Implements IDataReader.GetSchemaTable
            Dim t = _r.GetSchemaTable()
            If t IsNot Nothing Then
                For Each row As DataRow In t.Rows
                    row("ColumnName") = GetName(CInt(row("ColumnOrdinal")))
                    ' The schema row is changed in place so that ColumnName and DataType match
                    ' GetName and GetFieldType. Other columns of the schema table keep Npgsql's
                    ' values.
                    If _bit(CInt(row("ColumnOrdinal"))) Then row("DataType") = GetType(Boolean)
                Next
            End If
            Return t
        End Function

        Public Function GetOrdinal(name As String) As Integer Implements IDataRecord.GetOrdinal
            ' The name is passed to Npgsql unchanged. A lookup by the spelling GetName returned
            ' therefore depends on Npgsql matching names regardless of case, not on the _names
            ' map.
            Return _r.GetOrdinal(name)
        End Function

        Default Public ReadOnly Property Item(i As Integer) As Object Implements IDataRecord.Item
            Get
                Return Bit(i, _r(i))
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Object Implements IDataRecord.Item
            Get
                Return Bit(_r.GetOrdinal(name), _r(name))
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer Implements IDataRecord.FieldCount
            Get
                Return _r.FieldCount
            End Get
        End Property

        Public ReadOnly Property Depth As Integer Implements IDataReader.Depth
            Get
                Return _r.Depth
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean Implements IDataReader.IsClosed
            Get
                Return _r.IsClosed
            End Get
        End Property

        Public ReadOnly Property RecordsAffected As Integer Implements IDataReader.RecordsAffected
            Get
                Return _r.RecordsAffected
            End Get
        End Property

        Public Function Read() As Boolean Implements IDataReader.Read
            Return _r.Read()
        End Function

        Public Function NextResult() As Boolean Implements IDataReader.NextResult
            Return _r.NextResult()
        End Function

        Public Sub Close() Implements IDataReader.Close
            _r.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _r.Dispose()
        End Sub

        Public Function GetValue(i As Integer) As Object Implements IDataRecord.GetValue
            Return Bit(i, _r.GetValue(i))
        End Function

        Public Function GetValues(values() As Object) As Integer Implements IDataRecord.GetValues
            Dim n = _r.GetValues(values)
            For i = 0 To n - 1
                values(i) = Bit(i, values(i))
            Next
            Return n
        End Function

        Public Function IsDBNull(i As Integer) As Boolean Implements IDataRecord.IsDBNull
            Return _r.IsDBNull(i)
        End Function

        Public Function GetFieldType(i As Integer) As Type Implements IDataRecord.GetFieldType
            Return If(_bit(i), GetType(Boolean), _r.GetFieldType(i))
        End Function

        Public Function GetDataTypeName(i As Integer) As String Implements IDataRecord.GetDataTypeName
            ' Returns the PostgreSQL type name, for example the name of the integer type that
            ' stands for a bit column. SqlDataReader returns SQL Server's names such as bit or
            ' int.
            Return _r.GetDataTypeName(i)
        End Function

        Public Function GetBoolean(i As Integer) As Boolean Implements IDataRecord.GetBoolean
            ' A flagged column is read as its integer value compared with zero. An integer column
            ' that was not flagged goes straight to Npgsql's GetBoolean, which does not convert an
            ' integer. SqlDataReader would give a bit column's value here directly.
            Return If(_bit(i), CBool(Bit(i, _r.GetValue(i))), _r.GetBoolean(i))
        End Function

        Public Function GetByte(i As Integer) As Byte Implements IDataRecord.GetByte
            Return _r.GetByte(i)
        End Function

        Public Function GetBytes(i As Integer, fieldOffset As Long, buffer() As Byte, bufferoffset As Integer, length As Integer) As Long Implements IDataRecord.GetBytes
            Return _r.GetBytes(i, fieldOffset, buffer, bufferoffset, length)
        End Function

        Public Function GetChar(i As Integer) As Char Implements IDataRecord.GetChar
            Return _r.GetChar(i)
        End Function

        Public Function GetChars(i As Integer, fieldoffset As Long, buffer() As Char, bufferoffset As Integer, length As Integer) As Long Implements IDataRecord.GetChars
            Return _r.GetChars(i, fieldoffset, buffer, bufferoffset, length)
        End Function

        Public Function GetData(i As Integer) As IDataReader Implements IDataRecord.GetData
            Return _r.GetData(i)
        End Function

        Public Function GetDateTime(i As Integer) As Date Implements IDataRecord.GetDateTime
            Return _r.GetDateTime(i)
        End Function

        Public Function GetDecimal(i As Integer) As Decimal Implements IDataRecord.GetDecimal
            Return _r.GetDecimal(i)
        End Function

        Public Function GetDouble(i As Integer) As Double Implements IDataRecord.GetDouble
            Return _r.GetDouble(i)
        End Function

        Public Function GetFloat(i As Integer) As Single Implements IDataRecord.GetFloat
            Return _r.GetFloat(i)
        End Function

        Public Function GetGuid(i As Integer) As Guid Implements IDataRecord.GetGuid
            Return _r.GetGuid(i)
        End Function

        Public Function GetInt16(i As Integer) As Short Implements IDataRecord.GetInt16
            Return _r.GetInt16(i)
        End Function

        Public Function GetInt32(i As Integer) As Integer Implements IDataRecord.GetInt32
            Return _r.GetInt32(i)
        End Function

        Public Function GetInt64(i As Integer) As Long Implements IDataRecord.GetInt64
            Return _r.GetInt64(i)
        End Function

        Public Function GetString(i As Integer) As String Implements IDataRecord.GetString
            Return _r.GetString(i)
        End Function

    End Class

End Namespace
