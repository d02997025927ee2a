' Part of the SQL Server stand-in (see Program.vb): turns the T-SQL that the application sends into
' PostgreSQL statements.
Imports System.Text

Public Enum TokKind
    Space
    Word
    Str
    Num
    Sym
End Enum

Public Class Tok
    Public Kind As TokKind
    Public Text As String
    Public Sub New(kind As TokKind, text As String)
        Me.Kind = kind
        Me.Text = text
    End Sub
    Public Function IsWord(w As String) As Boolean
        Return Kind = TokKind.Word AndAlso String.Equals(Text, w, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

Public Class TSql
    ''' <summary>Returns the identity column of a table, or Nothing.</summary>
    Public IdentityColumnOf As Func(Of String, String)

    Private Shared ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "JOIN", "ON", "WHERE", "SET", "FROM", "AS", "OUTER", "GROUP", "ORDER", "UNION", "HAVING"}

    ' ---- Tokens ----

    Public Shared Function Tokenize(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok), i As Integer = 0, n As Integer = sql.Length
        While i < n
            Dim c As Char = sql(i), j As Integer = i + 1
            If Char.IsWhiteSpace(c) Then
                While j < n AndAlso Char.IsWhiteSpace(sql(j)) : j += 1 : End While
                r.Add(New Tok(TokKind.Space, " "))
            ElseIf c = "-"c AndAlso j < n AndAlso sql(j) = "-"c Then
                While j < n AndAlso sql(j) <> vbLf : j += 1 : End While
                r.Add(New Tok(TokKind.Space, " "))
            ElseIf c = "/"c AndAlso j < n AndAlso sql(j) = "*"c Then
                Dim k As Integer = sql.IndexOf("*/", j + 1, StringComparison.Ordinal)
                j = IIf(k < 0, n, k + 2)
                r.Add(New Tok(TokKind.Space, " "))
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < n AndAlso sql(j) = "'"c) Then
                ' N'...' becomes a plain literal: PostgreSQL would type it as blank-padded char.
                If c <> "'"c Then j += 1
                Dim sb As New StringBuilder("'")
                While j < n
                    If sql(j) = "'"c Then
                        If j + 1 < n AndAlso sql(j + 1) = "'"c Then
                            sb.Append("''") : j += 2
                        Else
                            j += 1 : Exit While
                        End If
                    Else
                        sb.Append(sql(j)) : j += 1
                    End If
                End While
                r.Add(New Tok(TokKind.Str, sb.Append("'").ToString))
            ElseIf c = "["c Then
                ' A bracketed name ends at the first ], whereas SQL Server reads ]] inside
                ' brackets as one ] of the name.
                Dim k As Integer = sql.IndexOf("]"c, j)
                If k < 0 Then k = n
                r.Add(New Tok(TokKind.Word, sql.Substring(j, k - j)))
                j = Math.Min(k + 1, n)
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse "_@#$".IndexOf(sql(j)) >= 0) : j += 1 : End While
                r.Add(New Tok(TokKind.Word, sql.Substring(i, j - i)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso j < n AndAlso Char.IsDigit(sql(j))) Then
                While j < n AndAlso (Char.IsDigit(sql(j)) OrElse sql(j) = "."c) : j += 1 : End While
                r.Add(New Tok(TokKind.Num, sql.Substring(i, j - i)))
            Else
                If j < n AndAlso {"<>", "<=", ">=", "!=", "||", "::"}.Contains(sql.Substring(i, 2)) Then j += 1
                r.Add(New Tok(TokKind.Sym, sql.Substring(i, j - i)))
            End If
            i = j
        End While
        Return r
    End Function

    Private Shared Function Join(t As List(Of Tok), s As Integer, e As Integer) As String
        Dim sb As New StringBuilder
        For i As Integer = s To e - 1
            sb.Append(t(i).Text)
        Next
        Return sb.ToString
    End Function

    ''' <summary>Paren depth of each token; a parenthesis has the depth outside it.</summary>
    Private Shared Function Depths(t As List(Of Tok)) As Integer()
        Dim d(t.Count) As Integer, cur As Integer = 0
        For i As Integer = 0 To t.Count - 1
            If t(i).Text = ")" Then cur -= 1
            d(i) = cur
            If t(i).Text = "(" Then cur += 1
        Next
        d(t.Count) = -1
        Return d
    End Function

    Private Shared Function NextSolid(t As List(Of Tok), i As Integer) As Integer
        While i < t.Count AndAlso t(i).Kind = TokKind.Space : i += 1 : End While
        Return i
    End Function

    Private Shared Function PrevSolid(t As List(Of Tok), i As Integer) As Integer
        While i >= 0 AndAlso t(i).Kind = TokKind.Space : i -= 1 : End While
        Return i
    End Function

    ''' <summary>First index after i whose depth is below d (the end of that level).</summary>
    Private Shared Function LevelEnd(d() As Integer, i As Integer, lvl As Integer) As Integer
        Dim j As Integer = i
        While d(j) >= lvl : j += 1 : End While
        Return j
    End Function

    ''' <summary>Splits [s, e) at commas of depth lvl; returns the start indices and e.</summary>
    Private Shared Function SplitCommas(t As List(Of Tok), d() As Integer, s As Integer, e As Integer, lvl As Integer) As List(Of Integer)
        Dim r As New List(Of Integer) From {s}
        For i As Integer = s To e - 1
            If t(i).Text = "," AndAlso d(i) = lvl Then r.Add(i + 1)
        Next
        r.Add(e + 1)
        Return r
    End Function

    ''' <summary>Splits a batch at semicolons outside parentheses.</summary>
    Public Shared Function SplitStatements(sql As String) As List(Of String)
        Dim t As List(Of Tok) = Tokenize(sql), d() As Integer = Depths(t), r As New List(Of String), s As Integer = 0
        For i As Integer = 0 To t.Count
            If i = t.Count OrElse (t(i).Text = ";" AndAlso d(i) = 0) Then
                Dim stmt As String = Join(t, s, i).Trim
                If stmt.Length > 0 Then r.Add(stmt)
                s = i + 1
            End If
        Next
        Return r
    End Function

    ''' <summary>The spelling that the statement gives each word, by its lower-case form.</summary>
    Public Shared Function Spellings(sql As String) As Dictionary(Of String, String)
        Dim r As New Dictionary(Of String, String)
        For Each tk As Tok In Tokenize(sql)
            If tk.Kind = TokKind.Word AndAlso Not r.ContainsKey(tk.Text.ToLowerInvariant) Then r(tk.Text.ToLowerInvariant) = tk.Text
        Next
        Return r
    End Function

    ' ---- Translation of one statement ----

    ''' <summary>Translates one T-SQL statement; LastIdentity replaces SCOPE_IDENTITY().</summary>
    Public Function Translate(stmt As String, lastIdentity As Object, ByRef returnsIdentity As Boolean) As String
        Dim t As List(Of Tok) = Tokenize(stmt)
        ' dbo.name -> name
        For i As Integer = t.Count - 2 To 0 Step -1
            If t(i).IsWord("dbo") AndAlso t(i + 1).Text = "." Then t.RemoveRange(i, 2)
        Next
        Dim first As Integer = NextSolid(t, 0)
        If first < t.Count AndAlso t(first).IsWord("UPDATE") Then t = Tokenize(RewriteUpdate(t))
        t = RewriteOrderBy(t)
        t = RewriteTop(t)
        Dim ddl As Boolean = first + 2 < t.Count AndAlso (t(first).IsWord("CREATE") OrElse t(first).IsWord("ALTER")) AndAlso t(NextSolid(t, first + 1)).IsWord("TABLE")
        Dim sql As String = Render(t, Depths(t), 0, t.Count, ddl, lastIdentity)
        returnsIdentity = False
        If first < t.Count AndAlso t(first).IsWord("INSERT") AndAlso IdentityColumnOf IsNot Nothing Then
            Dim k As Integer = NextSolid(t, first + 1)
            If t(k).IsWord("INTO") Then k = NextSolid(t, k + 1)
            Dim col As String = IdentityColumnOf(t(k).Text)
            If col IsNot Nothing Then
                sql &= " RETURNING " & col
                returnsIdentity = True
            End If
        End If
        Return sql
    End Function

    ''' <summary>
    ''' UPDATE x SET ... FROM target [alias] INNER JOIN other ON cond [...] WHERE w becomes
    ''' UPDATE target [AS alias] SET ... FROM other [...] WHERE (cond) AND (w).
    ''' </summary>
    Private Function RewriteUpdate(t As List(Of Tok)) As String
        Dim d() As Integer = Depths(t), iSet As Integer = -1, iFrom As Integer = -1, iWhere As Integer = t.Count
        For i As Integer = 0 To t.Count - 1
            If d(i) <> 0 Then Continue For
            If iSet < 0 AndAlso t(i).IsWord("SET") Then iSet = i
            If iSet >= 0 AndAlso iFrom < 0 AndAlso t(i).IsWord("FROM") Then iFrom = i
            If iFrom >= 0 AndAlso t(i).IsWord("WHERE") Then iWhere = i : Exit For
        Next
        If iSet < 0 Then Return Join(t, 0, t.Count)
        ' SET a.col = ... -> SET col = ...
        Dim sets As New StringBuilder, bounds As List(Of Integer) = SplitCommas(t, d, iSet + 1, IIf(iFrom < 0, iWhere, iFrom), 0)
        For b As Integer = 0 To bounds.Count - 2
            Dim s As Integer = NextSolid(t, bounds(b)), e As Integer = bounds(b + 1) - 1
            If s + 2 < e AndAlso t(s).Kind = TokKind.Word AndAlso t(s + 1).Text = "." Then s += 2
            sets.Append(IIf(b > 0, ", ", "") & Join(t, s, e).Trim)
        Next
        Dim target As String = t(NextSolid(t, 1)).Text
        Dim whereText As String = IIf(iWhere < t.Count, Join(t, iWhere + 1, t.Count), "")
        If iFrom < 0 Then Return "UPDATE " & target & " SET " & sets.ToString & IIf(whereText <> "", " WHERE " & whereText, "")
        ' The first FROM item: name [AS] [alias]
        Dim k As Integer = NextSolid(t, iFrom + 1), name As String = t(k).Text, aliasName As String = Nothing
        k = NextSolid(t, k + 1)
        If t(k).IsWord("AS") Then k = NextSolid(t, k + 1)
        If k < iWhere AndAlso t(k).Kind = TokKind.Word AndAlso Not Keywords.Contains(t(k).Text) Then aliasName = t(k).Text : k = NextSolid(t, k + 1)
        If Not (String.Equals(name, target, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(aliasName, target, StringComparison.OrdinalIgnoreCase)) Then Return Join(t, 0, t.Count)
        If t(k).IsWord("INNER") Then k = NextSolid(t, k + 1)
        If Not t(k).IsWord("JOIN") Then Return Join(t, 0, t.Count)
        ' The joined item, its ON condition, and any further joins.
        Dim iOn As Integer = k + 1
        While iOn < iWhere AndAlso Not (t(iOn).IsWord("ON") AndAlso d(iOn) = 0) : iOn += 1 : End While
        Dim iRest As Integer = iOn + 1
        While iRest < iWhere AndAlso Not (d(iRest) = 0 AndAlso {"INNER", "LEFT", "RIGHT", "FULL", "CROSS", "JOIN"}.Any(Function(w) t(iRest).IsWord(w))) : iRest += 1 : End While
        Return "UPDATE " & name & IIf(aliasName Is Nothing, "", " AS " & aliasName) & " SET " & sets.ToString &
            " FROM " & Join(t, k + 1, iOn).Trim & " " & Join(t, iRest, iWhere).Trim &
            " WHERE (" & Join(t, iOn + 1, iRest).Trim & ")" & IIf(whereText <> "", " AND (" & whereText & ")", "")
    End Function

    Private Shared Function HasUnionBefore(t As List(Of Tok), d() As Integer, i As Integer, lvl As Integer) As Boolean
        For j As Integer = i - 1 To 0 Step -1
            If d(j) < lvl Then Return False
            If d(j) = lvl AndAlso t(j).IsWord("UNION") Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' ORDER BY items get SQL Server's NULL order (first ascending, last descending); after a
    ''' UNION, the items lose their table prefix.
    ''' </summary>
    Private Shared Function RewriteOrderBy(t As List(Of Tok)) As List(Of Tok)
        Dim d() As Integer = Depths(t), r As New List(Of Tok)(t), ins As New SortedDictionary(Of Integer, String), drop As New HashSet(Of Integer)
        For i As Integer = 0 To t.Count - 1
            If Not t(i).IsWord("ORDER") Then Continue For
            Dim b As Integer = NextSolid(t, i + 1)
            If b >= t.Count OrElse Not t(b).IsWord("BY") Then Continue For
            Dim lvl As Integer = d(i), e As Integer = b + 1
            While d(e) >= lvl AndAlso Not (d(e) = lvl AndAlso ({"LIMIT", "OFFSET", "UNION", "FOR"}.Any(Function(w) t(e).IsWord(w)))) : e += 1 : End While
            Dim afterUnion As Boolean = HasUnionBefore(t, d, i, lvl)
            Dim bounds As List(Of Integer) = SplitCommas(t, d, b + 1, e, lvl)
            For k As Integer = 0 To bounds.Count - 2
                Dim last As Integer = PrevSolid(t, bounds(k + 1) - 2)
                Dim hasNulls As Boolean = False
                For m As Integer = bounds(k) To last
                    If t(m).IsWord("NULLS") Then hasNulls = True
                    If afterUnion AndAlso t(m).Kind = TokKind.Word AndAlso m + 2 <= last AndAlso t(m + 1).Text = "." Then drop.Add(m) : drop.Add(m + 1)
                Next
                If Not hasNulls Then ins(last + 1) = IIf(t(last).IsWord("DESC"), " NULLS LAST", " NULLS FIRST")
            Next
        Next
        For Each kv In ins.Reverse
            r.Insert(kv.Key, New Tok(TokKind.Space, kv.Value))
        Next
        For Each i As Integer In drop
            r(i + ins.Keys.Where(Function(p) p <= i).Count) = New Tok(TokKind.Space, "")
        Next
        Return r
    End Function

    ''' <summary>
    ''' SELECT TOP n becomes LIMIT n at the end of that SELECT; where its level holds a UNION, each
    ''' such SELECT is put in parentheses with its LIMIT.
    ''' </summary>
    Private Shared Function RewriteTop(t As List(Of Tok)) As List(Of Tok)
        Dim d() As Integer = Depths(t), ins As New List(Of KeyValuePair(Of Integer, String)), blank As New HashSet(Of Integer)
        For i As Integer = 0 To t.Count - 1
            If Not t(i).IsWord("SELECT") Then Continue For
            Dim k As Integer = NextSolid(t, i + 1)
            If k >= t.Count OrElse Not t(k).IsWord("TOP") Then Continue For
            Dim lvl As Integer = d(i), n As Integer = NextSolid(t, k + 1), limit As String, lastTop As Integer
            If t(n).Text = "(" Then
                Dim close As Integer = n + 1
                While Not (t(close).Text = ")" AndAlso d(close) = lvl) : close += 1 : End While
                limit = Join(t, n + 1, close) : lastTop = close
            Else
                limit = t(n).Text : lastTop = n
            End If
            ' Only the count moves to LIMIT, so TOP n PERCENT and WITH TIES are not recognised and
            ' their words stay in the statement.
            For m As Integer = k To lastTop : blank.Add(m) : Next
            ' Does this level hold a UNION?
            Dim s As Integer = i, union As Boolean = False
            While s > 0 AndAlso d(s - 1) >= lvl : s -= 1 : End While
            Dim lend As Integer = LevelEnd(d, i, lvl)
            For m As Integer = s To lend - 1
                If d(m) = lvl AndAlso t(m).IsWord("UNION") Then union = True
            Next
            If Not union Then
                ins.Add(New KeyValuePair(Of Integer, String)(lend, " LIMIT " & limit))
            Else
                Dim e As Integer = i + 1
                While e < lend AndAlso Not (d(e) = lvl AndAlso (t(e).IsWord("UNION") OrElse t(e).IsWord("ORDER"))) : e += 1 : End While
                ins.Add(New KeyValuePair(Of Integer, String)(i, "("))
                ins.Add(New KeyValuePair(Of Integer, String)(e, " LIMIT " & limit & ") "))
            End If
        Next
        Dim r As New List(Of Tok)
        For i As Integer = 0 To t.Count
            For Each kv In ins.Where(Function(p) p.Key = i)
                r.Add(New Tok(TokKind.Space, kv.Value))
            Next
            If i < t.Count Then r.Add(IIf(blank.Contains(i), New Tok(TokKind.Space, ""), t(i)))
        Next
        Return r
    End Function

    Private Shared ReadOnly TypeMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"NVARCHAR", "VARCHAR"}, {"NCHAR", "CHAR"}, {"DATETIME", "TIMESTAMP(3)"}, {"SMALLDATETIME", "TIMESTAMP(0)"}, {"DATETIME2", "TIMESTAMP"},
        {"BIT", "BOOLEAN"}, {"TINYINT", "SMALLINT"}, {"FLOAT", "DOUBLE PRECISION"}, {"MONEY", "NUMERIC(19,4)"}, {"NTEXT", "TEXT"},
        {"UNIQUEIDENTIFIER", "UUID"}, {"VARBINARY", "BYTEA"}, {"IMAGE", "BYTEA"}}

    ''' <summary>A type name at t(i) rendered for PostgreSQL; i moves past a (MAX) it drops.</summary>
    Private Shared Function MapType(t As List(Of Tok), ByRef i As Integer) As String
        Dim name As String = t(i).Text, p As Integer = NextSolid(t, i + 1)
        If p + 2 < t.Count AndAlso t(p).Text = "(" AndAlso t(NextSolid(t, p + 1)).IsWord("MAX") Then
            i = NextSolid(t, NextSolid(t, p + 1) + 1)
            Return IIf(name.EndsWith("BINARY", StringComparison.OrdinalIgnoreCase), "BYTEA", "TEXT")
        End If
        Dim mapped As String = Nothing
        If TypeMap.TryGetValue(name, mapped) AndAlso mapped.Contains("(") AndAlso p < t.Count AndAlso t(p).Text = "(" Then mapped = mapped.Substring(0, mapped.IndexOf("("c))
        Return IIf(mapped Is Nothing, name, mapped)
    End Function

    Private Shared ReadOnly DateParts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"mi", "minute"}, {"n", "minute"}, {"minute", "minute"}, {"hh", "hour"}, {"hour", "hour"}, {"dd", "day"}, {"d", "day"}, {"day", "day"},
        {"ss", "second"}, {"s", "second"}, {"second", "second"}, {"mm", "month"}, {"m", "month"}, {"month", "month"},
        {"yy", "year"}, {"yyyy", "year"}, {"year", "year"}, {"wk", "week"}, {"ww", "week"}, {"week", "week"}}

    Private Shared ReadOnly Functions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "ISNULL", "GETDATE", "SCOPE_IDENTITY", "CHARINDEX", "LEN", "SPACE", "ISNUMERIC", "DATEADD"}

    ''' <summary>Renders [s, e), translating the T-SQL functions and, in DDL, the types.</summary>
    Private Function Render(t As List(Of Tok), d() As Integer, s As Integer, e As Integer, ddl As Boolean, lastIdentity As Object) As String
        Dim sb As New StringBuilder, i As Integer = s
        While i < e
            Dim tk As Tok = t(i), p As Integer = NextSolid(t, i + 1)
            If tk.Kind = TokKind.Word AndAlso p < e AndAlso t(p).Text = "(" Then
                Dim close As Integer = LevelEnd(d, p + 1, d(p) + 1)
                Dim a As New List(Of String)
                If Functions.Contains(tk.Text) Then
                    Dim bounds As List(Of Integer) = SplitCommas(t, d, p + 1, close, d(p) + 1)
                    For b As Integer = 0 To bounds.Count - 2
                        a.Add(Render(t, d, bounds(b), bounds(b + 1) - 1, ddl, lastIdentity).Trim)
                    Next
                End If
                Dim f As String = Nothing
                Select Case tk.Text.ToUpperInvariant
                    ' SQL Server's ISNULL takes the type of its first argument, while COALESCE
                    ' takes the type of highest precedence among its arguments.
                    Case "ISNULL" : f = "COALESCE(" & String.Join(", ", a) & ")"
                    Case "GETDATE" : f = "LOCALTIMESTAMP(3)"
                    ' The value is cast to integer, whereas SQL Server's SCOPE_IDENTITY() returns
                    ' numeric(38,0).
                    Case "SCOPE_IDENTITY" : f = IIf(lastIdentity Is Nothing, "CAST(NULL AS INTEGER)", "CAST(" & Convert.ToString(lastIdentity) & " AS INTEGER)")
                    ' A third argument, the start position in SQL Server's CHARINDEX, is dropped,
                    ' so the search always starts at the first character.
                    Case "CHARINDEX" : f = "STRPOS(CAST(" & a(1) & " AS TEXT), CAST(" & a(0) & " AS TEXT))"
                    Case "LEN" : f = "LENGTH(RTRIM(CAST(" & a(0) & " AS TEXT)))"
                    Case "SPACE" : f = "REPEAT(' ', " & a(0) & ")"
                    ' Only plain decimal and exponent numbers give 1, whereas SQL Server's
                    ' ISNUMERIC also gives 1 for strings such as a lone currency sign, '+' or '-'.
                    Case "ISNUMERIC" : f = "(CASE WHEN CAST(" & a(0) & " AS TEXT) ~ '^\s*[-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?\s*$' THEN 1 ELSE 0 END)"
                    Case "DATEADD"
                        Dim unit As String = "day"
                        ' A date part missing from DateParts falls back to day, whereas SQL Server
                        ' rejects the statement. Quarter, dayofyear, weekday and millisecond are
                        ' among the parts that are missing.
                        DateParts.TryGetValue(a(0), unit)
                        f = "(CAST(" & a(2) & " AS TIMESTAMP(3)) + (" & a(1) & ") * INTERVAL '1 " & unit & "')"
                    Case "CAST"
                        Dim k As Integer = close - 1
                        While k > p AndAlso Not (t(k).IsWord("AS") AndAlso d(k) = d(p) + 1) : k -= 1 : End While
                        If k > p Then
                            Dim ti As Integer = NextSolid(t, k + 1), typ As String = MapType(t, ti)
                            f = "CAST(" & Render(t, d, p + 1, k, ddl, lastIdentity).Trim & " AS " & typ & Render(t, d, ti + 1, close, ddl, lastIdentity) & ")"
                        End If
                    ' The seed and increment inside IDENTITY(...) are dropped, so numbering
                    ' follows PostgreSQL's defaults. A bare IDENTITY without parentheses is not
                    ' translated.
                    Case "IDENTITY" : If ddl Then f = "GENERATED BY DEFAULT AS IDENTITY"
                    Case Else
                        If ddl AndAlso TypeMap.ContainsKey(tk.Text) Then
                            Dim ti As Integer = i, typ As String = MapType(t, ti)
                            If ti <> i Then sb.Append(typ) : i = ti + 1 : Continue While
                        End If
                End Select
                If f IsNot Nothing Then
                    sb.Append(f)
                    i = close + 1
                    Continue While
                End If
                sb.Append(If(ddl AndAlso TypeMap.ContainsKey(tk.Text), MapType(t, i), tk.Text))
            ElseIf ddl AndAlso tk.Kind = TokKind.Word AndAlso TypeMap.ContainsKey(tk.Text) Then
                sb.Append(MapType(t, i))
            Else
                sb.Append(tk.Text)
            End If
            i += 1
        End While
        Return sb.ToString
    End Function
End Class
