' A small stand-in for SQL Server (which can't be had here): it speaks TDS to the program's SqlClient and
' hands the SQL to PostgreSQL 15. This file reads T-SQL text: tokens, statements (IF/BEGIN/END, batches
' without semicolons) and the few rewrites PostgreSQL cannot be taught by functions and operators.
Imports System.Text

Public Enum TK
    Word    ' identifier or keyword
    QName   ' [bracketed] or "quoted" identifier; Text is the inner name
    Str     ' string literal, quotes included, N prefix dropped
    Num
    Var     ' @name
    Op
    Param   ' $n after translation
End Enum

Public Class Tok
    Public Kind As TK
    Public Text As String
    Public Sub New(k As TK, t As String)
        Kind = k : Text = t
    End Sub
    Public Function Iz(ParamArray words() As String) As Boolean
        If Kind <> TK.Word AndAlso Kind <> TK.Op Then Return False
        For Each w In words
            If String.Equals(Text, w, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function
    Public Function Emit() As String
        If Kind = TK.QName Then Return """" & Text.Replace("""", """""") & """"
        Return Text
    End Function
End Class

''' <summary>A statement tree node: a plain statement, IF with branches, or BEGIN … END.</summary>
Public Class Node
    Public Kind As String          ' "stmt", "if", "block"
    Public Toks As List(Of Tok)    ' the statement, or the IF condition
    Public Body As New List(Of Node)
    Public ElseBody As New List(Of Node)
End Class

Public Module Tsql
    Public Function Tokenize(s As String) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0, n = s.Length
        While i < n
            Dim c = s(i)
            Dim nx = If(i + 1 < n, s(i + 1), ChrW(0))
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso nx = "-"c Then          ' line comment ends at CR or LF
                While i < n AndAlso s(i) <> vbCr AndAlso s(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso nx = "*"c Then
                Dim e = s.IndexOf("*/", i + 2)
                i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
                Dim st = If(c = "'"c, i, i + 1), j = st + 1
                While j < n
                    If s(j) = "'"c Then
                        If j + 1 < n AndAlso s(j + 1) = "'"c Then j += 2 : Continue While
                        Exit While
                    End If
                    j += 1
                End While
                ' A string without its closing quote runs to the end of the text, whereas SQL
                ' Server fails with an unclosed quotation mark.
                r.Add(New Tok(TK.Str, s.Substring(st, Math.Min(j + 1, n) - st)))
                i = j + 1
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c), j = i + 1, sb As New StringBuilder
                While j < n
                    If s(j) = close Then
                        If j + 1 < n AndAlso s(j + 1) = close Then sb.Append(close) : j += 2 : Continue While
                        Exit While
                    End If
                    sb.Append(s(j)) : j += 1
                End While
                r.Add(New Tok(TK.QName, sb.ToString())) : i = j + 1
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nx) AndAlso (r.Count = 0 OrElse r(r.Count - 1).Kind = TK.Op)) Then
                Dim j = i
                While j < n AndAlso Char.IsDigit(s(j)) : j += 1 : End While
                If j < n AndAlso s(j) = "."c Then
                    j += 1
                    While j < n AndAlso Char.IsDigit(s(j)) : j += 1 : End While
                End If
                If j + 1 < n AndAlso (s(j) = "e"c OrElse s(j) = "E"c) AndAlso (Char.IsDigit(s(j + 1)) OrElse
                        ((s(j + 1) = "+"c OrElse s(j + 1) = "-"c) AndAlso j + 2 < n AndAlso Char.IsDigit(s(j + 2)))) Then
                    j += 2
                    While j < n AndAlso Char.IsDigit(s(j)) : j += 1 : End While
                End If
                r.Add(New Tok(TK.Num, s.Substring(i, j - i))) : i = j   ' "12AND" gives 12, AND
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                Dim j = i + 1
                While j < n AndAlso (Char.IsLetterOrDigit(s(j)) OrElse "_@#$".IndexOf(s(j)) >= 0) : j += 1 : End While
                r.Add(New Tok(If(c = "@"c, TK.Var, TK.Word), s.Substring(i, j - i))) : i = j
            Else
                Dim two = If(i + 1 < n, s.Substring(i, 2), "")
                If {"<>", "!=", ">=", "<=", "::", "||", "!<", "!>"}.Contains(two) Then
                    r.Add(New Tok(TK.Op, two)) : i += 2
                Else
                    r.Add(New Tok(TK.Op, c.ToString())) : i += 1
                End If
            End If
        End While
        Return r
    End Function

    ' ---------- statements ----------
    Private ReadOnly StmtStarts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "IF", "SET", "CREATE", "DROP", "ALTER", "BEGIN",
        "END", "ELSE", "PRINT", "EXEC", "EXECUTE", "TRUNCATE", "USE", "WHILE", "RETURN"}

    Public Function Parse(t As List(Of Tok)) As List(Of Node)
        Dim p = 0
        Return ParseList(t, p, False)
    End Function

    Private Function ParseList(t As List(Of Tok), ByRef p As Integer, inBlock As Boolean) As List(Of Node)
        Dim r As New List(Of Node)
        While p < t.Count
            If t(p).Iz(";") Then p += 1 : Continue While
            If inBlock AndAlso t(p).Iz("END") Then p += 1 : Exit While
            r.Add(ParseOne(t, p))
        End While
        Return r
    End Function

    Private Function ParseOne(t As List(Of Tok), ByRef p As Integer) As Node
        If t(p).Iz("BEGIN") AndAlso Not (p + 1 < t.Count AndAlso t(p + 1).Iz("TRAN", "TRANSACTION")) Then
            p += 1
            Return New Node With {.Kind = "block", .Body = ParseList(t, p, True)}
        End If
        If t(p).Iz("IF") Then
            p += 1
            Dim nd As New Node With {.Kind = "if", .Toks = ReadUntilBoundary(t, p, True)}
            If p < t.Count Then nd.Body.Add(ParseOne(t, p))
            While p < t.Count AndAlso t(p).Iz(";") : p += 1 : End While
            If p < t.Count AndAlso t(p).Iz("ELSE") Then
                p += 1
                nd.ElseBody.Add(ParseOne(t, p))
            End If
            Return nd
        End If
        Return New Node With {.Kind = "stmt", .Toks = ReadUntilBoundary(t, p, False)}
    End Function

    ''' <summary>Collects one statement's tokens: up to a ';' or a keyword that starts a new statement, at
    ''' bracket depth 0 and outside CASE … END.</summary>
    Private Function ReadUntilBoundary(t As List(Of Tok), ByRef p As Integer, cond As Boolean) As List(Of Tok)
        Dim r As New List(Of Tok), depth = 0, caseDepth = 0
        While p < t.Count
            Dim k = t(p)
            If k.Iz("(") Then depth += 1
            If k.Iz(")") Then depth -= 1
            If k.Iz("CASE") Then caseDepth += 1
            If k.Iz("END") AndAlso caseDepth > 0 Then caseDepth -= 1 : r.Add(k) : p += 1 : Continue While
            If depth = 0 AndAlso caseDepth = 0 AndAlso r.Count > 0 Then
                If k.Iz(";") Then Exit While
                If k.Kind = TK.Word AndAlso StmtStarts.Contains(k.Text) Then
                    Dim first = r(0).Text.ToUpperInvariant(), prev = r(r.Count - 1)
                    Dim cont = False
                    If k.Iz("SELECT") Then
                        cont = prev.Iz("UNION", "ALL", "EXCEPT", "INTERSECT", "(") OrElse
                               (first = "INSERT" AndAlso Not r.Exists(Function(x) x.Iz("VALUES", "SELECT")))
                    ElseIf k.Iz("SET") Then
                        cont = first = "UPDATE"
                    ElseIf k.Iz("IF") Then
                        cont = first = "DROP"
                    End If
                    If Not cont Then Exit While
                End If
            End If
            r.Add(k) : p += 1
        End While
        Return r
    End Function

    ' ---------- translation ----------
    ''' <summary>Result of translating one statement: PostgreSQL text and the values of its $n parameters.</summary>
    Public Class Translated
        Public Sql As String
        Public Values As New List(Of Object)
    End Class

    Public Function Translate(t As List(Of Tok), vars As Dictionary(Of String, Object)) As Translated
        Dim tr As New Translated
        Dim idx As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim rw = Rewrite(t, vars, tr, idx)
        rw = LimitsAndNulls(rw)
        tr.Sql = String.Join(" ", rw.Select(Function(x) x.Emit()))
        Return tr
    End Function

    Private Function MatchClose(t As List(Of Tok), open As Integer) As Integer
        Dim d = 0
        For i = open To t.Count - 1
            If t(i).Iz("(") Then d += 1
            If t(i).Iz(")") Then
                d -= 1
                If d = 0 Then Return i
            End If
        Next
        Return t.Count - 1
    End Function

    ''' <summary>Splits the tokens between the brackets at open and close at top-level commas.</summary>
    Private Function Args(t As List(Of Tok), open As Integer, close As Integer) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok)) From {New List(Of Tok)}, d = 0
        For i = open + 1 To close - 1
            If t(i).Iz("(") Then d += 1
            If t(i).Iz(")") Then d -= 1
            If d = 0 AndAlso t(i).Iz(",") Then r.Add(New List(Of Tok)) : Continue For
            r(r.Count - 1).Add(t(i))
        Next
        Return r
    End Function

    ''' <summary>T-SQL type name (with its (n) or (p,s)) to the PostgreSQL type used for it.</summary>
    Public Function MapType(t As List(Of Tok)) As String
        Dim name = t(0).Text.ToLowerInvariant()
        Dim argText = If(t.Count > 1, String.Join("", t.Skip(1).Select(Function(x) x.Text)), "")
        Dim isMax = argText.ToLowerInvariant().Contains("max")
        Select Case name
            Case "int", "integer" : Return "integer"
            Case "bigint" : Return "bigint"
            ' tinyint becomes smallint, so values outside 0 to 255 are stored instead of rejected.
            Case "smallint", "tinyint" : Return "smallint"
            Case "bit" : Return "boolean"
            ' decimal or numeric without (p,s) becomes unbounded numeric, not decimal(18,0) as in
            ' SQL Server.
            Case "decimal", "numeric" : Return "numeric" & argText
            Case "money" : Return "numeric(19,4)"
            ' float(n) always becomes double precision, even for n up to 24, where SQL Server uses
            ' real.
            Case "float" : Return "double precision"
            Case "real" : Return "real"
            Case "nvarchar", "varchar", "nchar", "char", "ntext", "text", "sysname"
                ' char, varchar, nchar or nvarchar without a length become unbounded varchar,
                ' while SQL Server gives them length 1 (30 in CAST and CONVERT).
                If isMax OrElse argText = "" OrElse name.EndsWith("text") Then Return If(argText = "" AndAlso name.EndsWith("char"), "varchar", "text")
                Return If(name.EndsWith("varchar"), "varchar", "char") & argText
            ' datetime and smalldatetime map to timestamp, which keeps microseconds instead of
            ' rounding to 1/300 second or to whole minutes.
            Case "datetime", "datetime2", "smalldatetime" : Return "timestamp"
            Case "date" : Return "date"
            Case "varbinary", "binary", "image" : Return "bytea"
            Case "uniqueidentifier" : Return "uuid"
            Case Else : Return String.Join("", t.Select(Function(x) x.Text))
        End Select
    End Function

    Private Function Rewrite(t As List(Of Tok), vars As Dictionary(Of String, Object), tr As Translated,
                             idx As Dictionary(Of String, Integer)) As List(Of Tok)
        Dim o As New List(Of Tok)
        Dim isCreateTable = t.Count > 1 AndAlso t(0).Iz("CREATE") AndAlso t(1).Iz("TABLE")
        Dim i = 0
        While i < t.Count
            Dim k = t(i)
            Dim nx = If(i + 1 < t.Count, t(i + 1), New Tok(TK.Op, ""))
            If isCreateTable AndAlso k.Iz("(") AndAlso o.Count = 3 Then
                ' CREATE TABLE name ( col type [IDENTITY(1,1)] …, … )
                Dim close = MatchClose(t, i)
                o.Add(k)
                Dim first = True
                For Each col In Args(t, i, close)
                    If Not first Then o.Add(New Tok(TK.Op, ","))
                    first = False
                    If col.Count < 2 OrElse col(0).Iz("CONSTRAINT", "PRIMARY", "FOREIGN", "UNIQUE", "CHECK") Then
                        o.AddRange(Rewrite(col, vars, tr, idx)) : Continue For
                    End If
                    o.Add(Ident(col(0)))
                    Dim e = 2
                    If col.Count > 2 AndAlso col(2).Iz("(") Then e = MatchClose(col, 2) + 1
                    o.Add(New Tok(TK.Word, MapType(col.GetRange(1, e - 1))))
                    Dim j = e
                    While j < col.Count
                        If col(j).Iz("IDENTITY") Then
                            ' The seed and increment of IDENTITY(seed, increment) are dropped, so
                            ' numbering starts at 1 and steps by 1. BY DEFAULT also accepts
                            ' explicit values without SET IDENTITY_INSERT ON, which SQL Server
                            ' rejects.
                            o.Add(New Tok(TK.Word, "GENERATED BY DEFAULT AS IDENTITY"))
                            j = If(j + 1 < col.Count AndAlso col(j + 1).Iz("("), MatchClose(col, j + 1) + 1, j + 1)
                        Else
                            o.Add(Ident(col(j))) : j += 1
                        End If
                    End While
                Next
                o.Add(t(close)) : i = close + 1 : Continue While
            End If
            If k.Iz("LIKE") Then
                ' ILIKE makes LIKE case-insensitive, but PostgreSQL patterns have no [ ] character
                ' ranges and treat backslash as the escape character, unlike SQL Server.
                o.Add(New Tok(TK.Word, "ILIKE")) : i += 1
            ElseIf k.Iz("geometry") AndAlso nx.Iz("::") AndAlso i + 2 < t.Count AndAlso t(i + 2).Iz("Point") Then
                o.Add(New Tok(TK.Word, "geometry_point")) : i += 3
            ElseIf k.Iz(".") AndAlso nx.Iz("STX", "STY") AndAlso o.Count > 0 AndAlso
                    (o(o.Count - 1).Kind = TK.Word OrElse o(o.Count - 1).Kind = TK.QName) Then
                ' GEO_POSITION.GEO.STX → (GEO_POSITION.GEO).STX (a field of the composite type geometry)
                Dim st = o.Count - 1
                While st >= 2 AndAlso o(st - 1).Iz(".") AndAlso (o(st - 2).Kind = TK.Word OrElse o(st - 2).Kind = TK.QName)
                    st -= 2
                End While
                o.Insert(st, New Tok(TK.Op, "("))
                o.Add(New Tok(TK.Op, ")")) : o.Add(k) : o.Add(New Tok(TK.Word, nx.Text)) : i += 2
            ElseIf k.Iz("DATEADD", "DATEDIFF", "DATEPART", "DATENAME") AndAlso nx.Iz("(") AndAlso
                    i + 2 < t.Count AndAlso t(i + 2).Kind = TK.Word Then
                o.Add(k) : o.Add(nx) : o.Add(New Tok(TK.Str, "'" & t(i + 2).Text & "'")) : i += 3
            ElseIf k.Iz("CONVERT") AndAlso nx.Iz("(") Then
                ' CONVERT(date, x, style) → tsql_date(x, style); CONVERT(type, x) → CAST(x AS type)
                Dim close = MatchClose(t, i + 1)
                Dim a = Args(t, i + 1, close)
                Dim typ = MapType(a(0))
                If typ = "date" Then
                    o.Add(New Tok(TK.Word, "tsql_date")) : o.Add(nx)
                    o.AddRange(Rewrite(a(1), vars, tr, idx))
                    o.Add(New Tok(TK.Op, ","))
                    o.Add(If(a.Count > 2, Rewrite(a(2), vars, tr, idx)(0), New Tok(TK.Num, "0")))
                Else
                    o.Add(New Tok(TK.Word, "CAST")) : o.Add(nx)
                    o.AddRange(Rewrite(a(1), vars, tr, idx))
                    o.Add(New Tok(TK.Word, "AS")) : o.Add(New Tok(TK.Word, typ))
                End If
                o.Add(New Tok(TK.Op, ")")) : i = close + 1
            ElseIf k.Iz("CAST") AndAlso nx.Iz("(") Then
                Dim close = MatchClose(t, i + 1)
                Dim inner = t.GetRange(i + 2, close - i - 2)
                Dim asAt = -1, d = 0
                For j = 0 To inner.Count - 1
                    If inner(j).Iz("(") Then d += 1
                    If inner(j).Iz(")") Then d -= 1
                    If d = 0 AndAlso inner(j).Iz("AS") Then asAt = j
                Next
                o.Add(k) : o.Add(nx)
                o.AddRange(Rewrite(inner.GetRange(0, asAt), vars, tr, idx))
                o.Add(New Tok(TK.Word, "AS"))
                o.Add(New Tok(TK.Word, MapType(inner.GetRange(asAt + 1, inner.Count - asAt - 1))))
                o.Add(t(close)) : i = close + 1
            ElseIf k.Kind = TK.Var Then
                If Not vars.ContainsKey(k.Text) Then Throw New Exception("Must declare the scalar variable """ & k.Text & """.")
                If Not idx.ContainsKey(k.Text) Then
                    tr.Values.Add(vars(k.Text)) : idx(k.Text) = tr.Values.Count
                End If
                o.Add(New Tok(TK.Param, "$" & idx(k.Text))) : i += 1
            ElseIf k.Kind = TK.Str AndAlso k.Text.Length < 2 Then
                o.Add(New Tok(TK.Str, "''")) : i += 1
            Else
                o.Add(Ident(k)) : i += 1
            End If
        End While
        Return o
    End Function

    ''' <summary>[Name] stays unquoted when it is a plain name (folded like any other), else becomes "Name".</summary>
    Private Function Ident(k As Tok) As Tok
        ' Names containing other characters stay quoted, and PostgreSQL matches quoted names
        ' case-sensitively, unlike a case-insensitive SQL Server collation.
        If k.Kind = TK.QName AndAlso k.Text.Length > 0 AndAlso (Char.IsLetter(k.Text(0)) OrElse k.Text(0) = "_"c) AndAlso
                k.Text.All(Function(c) c < ChrW(128) AndAlso (Char.IsLetterOrDigit(c) OrElse c = "_"c)) Then
            Return New Tok(TK.Word, k.Text)
        End If
        Return k
    End Function

    ''' <summary>SELECT [DISTINCT] TOP n → LIMIT n at the end of that SELECT (its bracket level); ORDER BY items get
    ''' NULLS FIRST (ascending) or NULLS LAST (descending), as SQL Server sorts NULL lowest.</summary>
    Private Function LimitsAndNulls(t As List(Of Tok)) As List(Of Tok)
        Dim o As New List(Of Tok), depth = 0
        Dim limits As New Dictionary(Of Integer, String), orders As New HashSet(Of Integer)
        Dim nulls = Sub()
                        Dim last = o(o.Count - 1)
                        If o.Count >= 2 AndAlso o(o.Count - 2).Iz("NULLS") Then Return
                        o.Add(New Tok(TK.Word, If(last.Iz("DESC"), "NULLS LAST", "NULLS FIRST")))
                    End Sub
        Dim closeLevel = Sub(d As Integer)
                             If orders.Remove(d) Then nulls()
                             If limits.ContainsKey(d) Then o.Add(New Tok(TK.Word, "LIMIT " & limits(d))) : limits.Remove(d)
                         End Sub
        Dim i = 0
        While i < t.Count
            Dim k = t(i)
            If k.Iz("(") Then
                o.Add(k) : depth += 1
            ElseIf k.Iz(")") Then
                closeLevel(depth) : depth -= 1 : o.Add(k)
            ElseIf orders.Contains(depth) AndAlso k.Iz(",") Then
                nulls() : o.Add(k)
            ElseIf orders.Contains(depth) AndAlso k.Iz("LIMIT", "OFFSET", "FOR", "UNION", "EXCEPT", "INTERSECT") Then
                nulls() : orders.Remove(depth) : o.Add(k)
            ElseIf k.Iz("ORDER") AndAlso i + 1 < t.Count AndAlso t(i + 1).Iz("BY") Then
                o.Add(k) : o.Add(t(i + 1)) : i += 1 : orders.Add(depth)
            ElseIf k.Iz("SELECT") Then
                o.Add(k)
                If i + 1 < t.Count AndAlso t(i + 1).Iz("DISTINCT", "ALL") Then o.Add(t(i + 1)) : i += 1
                If i + 1 < t.Count AndAlso t(i + 1).Iz("TOP") Then
                    If t(i + 2).Iz("(") Then
                        limits(depth) = t(i + 3).Text : i += 4
                    Else
                        limits(depth) = t(i + 2).Text : i += 2
                    End If
                End If
            Else
                o.Add(k)
            End If
            i += 1
        End While
        closeLevel(0)
        Return o
    End Function
End Module
