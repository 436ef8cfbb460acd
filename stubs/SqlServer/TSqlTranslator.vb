' The stand-in for SQL Server, which cannot run here: rewrites the tokens of one T-SQL statement as SQLite.
Imports System.Text

''' <summary>
''' Statement, CreateTable and Tr rewrite lexed T-SQL tokens as SQLite text; Tr walks one level at a
''' time, recursing into parentheses and calls, and hands its output to Plus, which turns + into
''' tsql_add calls.
''' </summary>
Friend Class TSqlTranslator
    Private ReadOnly Lookup As Func(Of String, String)
    Private ReadOnly Known As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Const NowSql As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"
    ''' <summary>
    ''' SUBSTRING as substr counts a negative start from the end of the text, where SQL Server
    ''' counts it before the first character; SCOPE_IDENTITY as last_insert_rowid gives 0 rather
    ''' than NULL when nothing has been inserted, and is not limited to the current scope.
    ''' </summary>
    Private Shared ReadOnly Renames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"ISNULL", "ifnull"}, {"LEN", "tsql_len"}, {"LEFT", "tsql_left"}, {"RIGHT", "tsql_right"}, {"CHARINDEX", "tsql_charindex"},
        {"SUBSTRING", "substr"}, {"SCOPE_IDENTITY", "last_insert_rowid"}}
    ''' <summary>Words that end an operand of +.</summary>
    Private Shared ReadOnly Bounds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "ON", "AS", "THEN", "WHEN", "ELSE", "END", "CASE", "LIKE", "IN", "IS",
        "BETWEEN", "ORDER", "BY", "GROUP", "HAVING", "JOIN", "INNER", "LEFT", "RIGHT", "OUTER", "CROSS", "FULL", "SET", "VALUES",
        "DISTINCT", "UNION", "ALL", "EXISTS", "ASC", "DESC", "LIMIT", "INTO", "INSERT", "UPDATE", "DELETE", "ESCAPE", "COLLATE",
        "OFFSET", "EXCEPT", "INTERSECT", "WITH", "RETURN", "DEFAULT", "APPLY"}
    Public Shared ReadOnly TextTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "TEXT", "NTEXT", "SYSNAME", "XML"}
    Public Shared ReadOnly DateTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"DATETIME", "DATE", "SMALLDATETIME", "DATETIME2"}

    ''' <summary>lookup gives the source of a stored function by name, or Nothing.</summary>
    Public Sub New(ByVal lookup As Func(Of String, String))
        Me.Lookup = lookup
    End Sub

    Public Shared Function W(ByVal s As String) As Token
        Return New Token("w"c, s)
    End Function
    Public Shared Function Op(ByVal s As String) As Token
        Return New Token("o"c, s)
    End Function
    Public Shared Function Raw(ByVal s As String) As Token
        Return New Token("r"c, s)
    End Function
    Private Shared Function Quote(ByVal s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    ''' <summary>Index of the ")" that closes the "(" at open.</summary>
    Public Shared Function Close(ByVal t As List(Of Token), ByVal open As Integer) As Integer
        Dim d As Integer = 0
        For i As Integer = open To t.Count - 1
            If t(i).IsOp("(") Then d += 1
            If t(i).IsOp(")") Then
                d -= 1
                If d = 0 Then Return i
            End If
        Next
        Throw New StandInException("Incorrect syntax: ')' expected in: " & Render(t))
    End Function

    ''' <summary>First index from start, outside parentheses, of a word (or an operator).</summary>
    Public Shared Function IndexAt0(ByVal t As List(Of Token), ByVal word As String, ByVal start As Integer) As Integer
        Dim d As Integer = 0
        For i As Integer = Math.Max(start, 0) To t.Count - 1
            If d = 0 AndAlso (t(i).IsWord(word) OrElse t(i).IsOp(word)) Then Return i
            If t(i).IsOp("(") Then d += 1
            If t(i).IsOp(")") Then d -= 1
        Next
        Return -1
    End Function

    ''' <summary>Splits a token list at separators outside parentheses.</summary>
    Public Shared Function Split(ByVal t As List(Of Token), Optional ByVal sep As String = ",") As List(Of List(Of Token))
        Dim r As New List(Of List(Of Token)) From {New List(Of Token)}
        Dim d As Integer = 0
        For Each k As Token In t
            If k.IsOp("(") Then d += 1
            If k.IsOp(")") Then d -= 1
            If d = 0 AndAlso k.IsOp(sep) Then r.Add(New List(Of Token)) Else r(r.Count - 1).Add(k)
        Next
        Return r
    End Function

    Public Shared Function Render(ByVal t As IEnumerable(Of Token)) As String
        Dim sb As New StringBuilder
        Dim prev As Token = Nothing
        For Each k As Token In t
            If prev IsNot Nothing AndAlso Not (k.IsOp(".") OrElse prev.IsOp(".") OrElse k.IsOp(",") OrElse k.IsOp(")") OrElse prev.IsOp("(")) Then sb.Append(" "c)
            sb.Append(k.Sql())
            prev = k
        Next
        Return sb.ToString()
    End Function

    ''' <summary>One DML or query statement, with T-SQL's own forms of INSERT, DELETE and UPDATE … FROM.</summary>
    Public Function Statement(ByVal src As List(Of Token)) As String
        Dim s As New List(Of Token)(src)
        ' For an IDENTITY column this DELETE leaves the AUTOINCREMENT counter in sqlite_sequence
        ' where it was, so later values go on from the old highest, whereas SQL Server's TRUNCATE
        ' resets the identity to its seed.
        If s(0).IsWord("TRUNCATE") Then s.RemoveRange(0, 2) : s.InsertRange(0, {W("DELETE"), W("FROM")})
        If s(0).IsWord("INSERT") AndAlso Not s(1).IsWord("INTO") Then s.Insert(1, W("INTO"))
        If s(0).IsWord("DELETE") Then
            Dim f As Integer = IndexAt0(s, "FROM", 1)
            If f < 0 Then
                s.Insert(1, W("FROM"))
            ElseIf f > 1 Then ' DELETE a FROM t a JOIN … : delete the rows the join finds
                Dim target As Token = s(f - 1)
                Dim tbl As Token = TargetTable(s, f, s.Count, target)
                Dim r As New List(Of Token) From {W("DELETE"), W("FROM"), tbl, W("WHERE"), W("rowid"), W("IN"), Op("("), W("SELECT"), target, Op("."), W("rowid")}
                r.AddRange(s.Skip(f)) : r.Add(Op(")"))
                s = r
            End If
        End If
        If s(0).IsWord("UPDATE") Then
            Dim st As Integer = IndexAt0(s, "SET", 1)
            Dim f As Integer = IndexAt0(s, "FROM", st)
            Dim sets As List(Of Token) = s.GetRange(st + 1, If(f < 0, s.Count, f) - st - 1)
            Dim items As New List(Of List(Of Token))
            For Each it As List(Of Token) In Split(sets) ' SET a.col = … names the column alone in SQLite
                If it.Count > 3 AndAlso it(1).IsOp(".") AndAlso it(3).IsOp("=") Then it.RemoveRange(0, 2)
                items.Add(it)
            Next
            sets = New List(Of Token)
            For Each it As List(Of Token) In items
                If sets.Count > 0 Then sets.Add(Op(","))
                sets.AddRange(it)
            Next
            Dim target As Token = s(st - 1)
            Dim wh As Integer = IndexAt0(s, "WHERE", f)
            Dim tbl As Token = If(f < 0, Nothing, TargetTable(s, f, If(wh < 0, s.Count, wh), target))
            Dim r As New List(Of Token)
            If tbl Is Nothing Then
                r.AddRange(s.GetRange(0, st + 1)) : r.AddRange(sets)
                If f >= 0 Then r.AddRange(s.Skip(f))
            Else ' UPDATE a SET … FROM t a JOIN …: the target joined to the FROM rows by rowid
                r.AddRange({W("UPDATE"), tbl, W("AS"), W("__u"), W("SET")}) : r.AddRange(sets)
                r.AddRange(s.GetRange(f, If(wh < 0, s.Count, wh) - f))
                r.AddRange({W("WHERE"), W("__u"), Op("."), W("rowid"), Op("="), target, Op("."), W("rowid")})
                If wh >= 0 Then r.AddRange({W("AND"), Op("(")}) : r.AddRange(s.Skip(wh + 1)) : r.Add(Op(")"))
            End If
            s = r
        End If
        Return Render(Tr(s))
    End Function

    ''' <summary>The table that an alias (or the table's own name) names in a FROM clause, else Nothing.</summary>
    Private Shared Function TargetTable(ByVal s As List(Of Token), ByVal f As Integer, ByVal e As Integer, ByVal target As Token) As Token
        Dim d As Integer = 0
        For k As Integer = f + 1 To e - 1
            If s(k).IsOp("(") Then d += 1
            If s(k).IsOp(")") Then d -= 1
            If d = 0 AndAlso s(k).IsName AndAlso String.Equals(s(k).Text, target.Text, StringComparison.OrdinalIgnoreCase) Then
                Dim p As Token = s(k - 1)
                If p.IsWord("FROM", "JOIN") OrElse p.IsOp(",") OrElse p.IsOp(".") Then Return s(k)
                If p.IsWord("AS") Then Return s(k - 2)
                If p.IsName Then Return p
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>CREATE TABLE with T-SQL types kept as declared types, IDENTITY as an autoincrement key, text compared without regard to case.</summary>
    Public Function CreateTable(ByVal t As List(Of Token)) As String
        Dim o As Integer = t.FindIndex(Function(x) x.IsOp("("))
        Dim c As Integer = Close(t, o)
        Dim name As Token = t(o - 1)
        Dim defs As List(Of List(Of Token)) = Split(t.GetRange(o + 1, c - o - 1))
        Dim ident As String = Nothing
        For Each d As List(Of Token) In defs
            If Not IsConstraint(d(0)) AndAlso d.Any(Function(x) x.IsWord("IDENTITY")) Then ident = d(0).Text
        Next
        Dim parts As New List(Of String)
        For Each d As List(Of Token) In defs
            d = d.Where(Function(x) Not x.IsWord("CLUSTERED", "NONCLUSTERED")).ToList()
            ' Foreign keys are dropped, so no reference is checked on insert or delete, unlike SQL
            ' Server.
            If d(0).IsWord("FOREIGN") OrElse (d(0).IsWord("CONSTRAINT") AndAlso d(2).IsWord("FOREIGN")) Then Continue For
            If IsConstraint(d(0)) Then
                Dim g As Integer = d.FindIndex(Function(x) x.IsOp("("))
                If g >= 0 Then d = d.GetRange(0, Close(d, g) + 1)
                Dim pk As Integer = d.FindIndex(Function(x) x.IsWord("PRIMARY"))
                If pk >= 0 AndAlso ident IsNot Nothing Then
                    Dim cols = d.Skip(g + 1).Where(Function(x) x.IsName AndAlso Not x.IsWord("ASC", "DESC")).ToList()
                    If cols.Count = 1 AndAlso cols(0).Text.Equals(ident, StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' This UNIQUE, unlike a SQL Server primary key, lets its columns hold NULL in
                    ' SQLite unless they are declared NOT NULL.
                    d(pk) = W("UNIQUE") : d.RemoveAt(pk + 1)
                End If
                parts.Add(Render(Tr(d)))
            ElseIf d(1).IsWord("AS") Then
                parts.Add(Render(Tr(d)))
            Else
                Dim tp As String = d(1).Text, j As Integer = 2
                If j < d.Count AndAlso d(j).IsOp("(") Then
                    Dim cc As Integer = Close(d, j)
                    ' The length stays only in the declared type; SQLite does not enforce it, so
                    ' text longer than n is stored where SQL Server rejects it.
                    If Not d(j + 1).IsWord("MAX") Then tp &= Render(d.GetRange(j, cc - j + 1))
                    j = cc + 1
                End If
                Dim rest As New List(Of Token)
                Dim k As Integer = j
                While k < d.Count
                    ' The declared collation name is skipped and every text column gets TSQL_CI
                    ' instead, so a column declared case-sensitive still compares without regard
                    ' to case.
                    If d(k).IsWord("COLLATE") Then
                        k += 1
                    ElseIf d(k).IsWord("IDENTITY") Then
                        If k + 1 < d.Count AndAlso d(k + 1).IsOp("(") Then k = Close(d, k + 1)
                    ElseIf d(k).IsWord("PRIMARY", "KEY") AndAlso ident IsNot Nothing AndAlso d(0).Text = ident Then
                    ElseIf d(k).IsWord("DEFAULT") AndAlso k + 2 < d.Count AndAlso d(k + 1).Kind = "w"c AndAlso d(k + 2).IsOp("(") Then
                        Dim cc As Integer = Close(d, k + 2)
                        rest.AddRange({d(k), Op("(")}) : rest.AddRange(d.GetRange(k + 1, cc - k)) : rest.Add(Op(")"))
                        k = cc
                    Else
                        rest.Add(d(k))
                    End If
                    k += 1
                End While
                Dim col As String = New Token("q"c, d(0).Text).Sql()
                If ident IsNot Nothing AndAlso d(0).Text = ident Then
                    parts.Add(col & " INTEGER PRIMARY KEY AUTOINCREMENT " & Render(Tr(rest)))
                Else
                    parts.Add(col & " " & tp & " " & Render(Tr(rest)) & If(TextTypes.Contains(d(1).Text), " COLLATE TSQL_CI", If(DateTypes.Contains(d(1).Text), " COLLATE TSQL_DT", "")))
                End If
            End If
        Next
        Return "CREATE TABLE " & New Token("q"c, name.Text).Sql() & " (" & String.Join(", ", parts) & ")"
    End Function

    Private Shared Function IsConstraint(ByVal k As Token) As Boolean
        Return k.IsWord("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX")
    End Function

    ''' <summary>Translates a token list (a statement or the inside of parentheses).</summary>
    Public Function Tr(ByVal t As List(Of Token)) As List(Of Token)
        Dim o As New List(Of Token)
        Dim limit As String = Nothing
        Dim i As Integer = 0
        While i < t.Count
            Dim k As Token = t(i)
            Dim nx As Token = If(i + 1 < t.Count, t(i + 1), Nothing)
            If k.IsName AndAlso k.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso nx IsNot Nothing AndAlso nx.IsOp(".") Then
                i += 2
            ElseIf k.Kind = "w"c AndAlso nx IsNot Nothing AndAlso nx.IsOp("(") Then
                Dim c As Integer = Close(t, i + 1)
                If Not k.IsWord("WITH") Then o.AddRange(CallOf(k, t.GetRange(i + 2, c - i - 2), If(o.Count > 0, o(o.Count - 1), Nothing))) ' WITH (NOLOCK) hints are dropped
                i = c + 1
            ElseIf k.IsOp("(") Then
                Dim c As Integer = Close(t, i)
                o.Add(k) : o.AddRange(Tr(t.GetRange(i + 1, c - i - 1))) : o.Add(t(c))
                i = c + 1
            ElseIf k.Kind = "v"c AndAlso k.Text = "@@identity" Then
                o.Add(Raw("last_insert_rowid()")) : i += 1
            ElseIf k.Kind = "v"c AndAlso k.Text = "@@rowcount" Then
                o.Add(New Token("v"c, "@__rowcount")) : i += 1
            ElseIf k.IsWord("TOP") AndAlso nx IsNot Nothing Then ' TOP n becomes LIMIT n at the end of this SELECT
                If nx.IsOp("(") Then
                    Dim c As Integer = Close(t, i + 1)
                    limit = Render(Tr(t.GetRange(i + 1, c - i)))
                    i = c + 1
                Else
                    limit = nx.Sql() : i += 2
                End If
            ElseIf k.IsWord("COLLATE") AndAlso nx IsNot Nothing Then
                ' Any collation named in an expression becomes TSQL_CI, even a case-sensitive or
                ' binary one.
                o.Add(k) : o.Add(W("TSQL_CI")) : i += 2
            ElseIf k.IsWord("CURRENT_TIMESTAMP") Then
                o.Add(Raw(NowSql)) : i += 1
            Else
                o.Add(k) : i += 1
            End If
        End While
        If limit IsNot Nothing Then o.Add(W("LIMIT")) : o.Add(Raw(limit))
        Return Plus(o)
    End Function

    Private Function CallOf(ByVal k As Token, ByVal inner As List(Of Token), ByVal prev As Token) As List(Of Token)
        Dim a As List(Of List(Of Token)) = Split(inner)
        Dim r As New List(Of Token)
        Select Case k.Upper
            Case "CONVERT", "TRY_CONVERT"
                r.Add(Raw("tsql_convert(" & Quote(Render(a(0))) & ", " & Render(Tr(a(1))) & If(a.Count > 2, ", " & Render(Tr(a(2))), "") & ")"))
            Case "CAST", "TRY_CAST"
                Dim j As Integer = inner.FindLastIndex(Function(x) x.IsWord("AS"))
                r.Add(Raw("tsql_convert(" & Quote(Render(inner.Skip(j + 1))) & ", " & Render(Tr(inner.GetRange(0, j))) & ")"))
            Case "GETDATE", "SYSDATETIME"
                ' The time is local text to the millisecond, so SYSDATETIME loses the
                ' 100-nanosecond precision SQL Server gives it.
                r.Add(Raw(NowSql))
            Case Else
                Dim src As String = Nothing
                If prev IsNot Nothing AndAlso (prev.IsWord("FROM", "JOIN", "APPLY") OrElse prev.IsOp(",")) AndAlso Not Bounds.Contains(k.Text) Then
                    If Not Known.TryGetValue(k.Text, src) Then src = Lookup(k.Text) : Known(k.Text) = src
                End If
                If src IsNot Nothing Then
                    r.Add(Raw(TableFunction(src, a)))
                Else
                    Dim nm As String = Nothing
                    r.Add(If(Renames.TryGetValue(k.Text, nm), W(nm), k)) : r.Add(Op("(")) : r.AddRange(Tr(inner)) : r.Add(Op(")"))
                End If
        End Select
        Return r
    End Function

    ''' <summary>A stored table function as rows: RETURNS TABLE AS RETURN (SELECT …) with the arguments in place;
    ''' RETURNS @t TABLE (col type) is a splitter as dbo.SplitString(list, separator).</summary>
    Private Function TableFunction(ByVal src As String, ByVal a As List(Of List(Of Token))) As String
        Dim t As List(Of Token) = TSqlLexer.Tokenize(src)
        Dim i As Integer = t.FindIndex(Function(x) x.IsWord("RETURNS"))
        Dim pars As List(Of String) = t.Take(i).Where(Function(x) x.Kind = "v"c).Select(Function(x) x.Text).ToList()
        ' Any RETURNS @t TABLE function is run as a splitter of its first two arguments; only its
        ' first column's name and type are read from its source, not its body.
        If t(i + 1).Kind = "v"c Then
            Dim cols As List(Of List(Of Token)) = Split(t.GetRange(i + 4, Close(t, i + 3) - i - 4))
            Return SplitRows(a, cols(0)(0).Text, cols(0)(1).Text)
        End If
        Dim body As New List(Of Token)
        For Each x As Token In t.Skip(t.FindIndex(i, Function(y) y.IsWord("RETURN")) + 1)
            Dim p As Integer = If(x.Kind = "v"c, pars.IndexOf(x.Text), -1)
            If p >= 0 Then
                body.Add(Op("(")) : body.AddRange(a(p)) : body.Add(Op(")"))
            Else
                body.Add(x)
            End If
        Next
        Dim s As String = Render(Tr(body))
        Return If(body(0).IsOp("(") AndAlso Close(body, 0) = body.Count - 1, s, "(" & s & ")")
    End Function

    ''' <summary>The rows of list a(0) split at separator a(1), through a recursive CTE.</summary>
    Private Function SplitRows(ByVal a As List(Of List(Of Token)), ByVal col As String, ByVal tp As String) As String
        Dim x As String = "(" & Render(Tr(a(0))) & ")", s As String = "(" & Render(Tr(a(1))) & ")"
        Dim v As String = If(tp.ToUpperInvariant().Contains("INT"), "CAST(trim(_i) AS INTEGER)", "trim(_i)")
        Return "(WITH RECURSIVE _sp(_i, _r) AS (SELECT NULL, CAST(" & x & " AS TEXT) || " & s &
            " UNION ALL SELECT substr(_r, 1, instr(_r, " & s & ") - 1), substr(_r, instr(_r, " & s & ") + length(" & s & ")) FROM _sp WHERE _r <> '' AND length(" & s & ") > 0)" &
            " SELECT " & v & " AS """ & col & """ FROM _sp WHERE trim(_i) <> '')"
    End Function

    ''' <summary>T-SQL's + as tsql_add(a, b), which joins text and adds numbers, keeping the precedence of * / %.</summary>
    Private Shared Function Plus(ByVal o As List(Of Token)) As List(Of Token)
        If Not o.Any(Function(x) x.IsOp("+")) Then Return o
        Dim r As New List(Of Token)
        Dim acc As List(Of Token) = Nothing, term As List(Of Token) = Nothing, op As String = Nothing
        Dim expect As Boolean = True
        Dim flush As Action = Sub()
                                  If term IsNot Nothing Then acc = Join(acc, op, term)
                                  If acc IsNot Nothing Then r.AddRange(acc)
                                  acc = Nothing : term = Nothing : op = Nothing
                              End Sub
        Dim i As Integer = 0
        While i < o.Count
            Dim u As List(Of Token) = Unit(o, i)
            Dim k As Token = u(0)
            If k.IsWord("CASE") AndAlso u.Count > 2 Then ' the + inside CASE … END
                Dim inner As List(Of Token) = Plus(u.GetRange(1, u.Count - 2))
                inner.Insert(0, k) : inner.Add(u(u.Count - 1)) : u = inner
            End If
            If u.Count = 1 AndAlso ((k.Kind = "o"c AndAlso Not "+-*/%".Contains(k.Text)) OrElse (k.Kind = "w"c AndAlso Bounds.Contains(k.Text))) Then
                flush() : r.Add(k) : expect = True
            ElseIf u.Count = 1 AndAlso k.Kind = "o"c Then
                If expect Then
                    If term Is Nothing Then term = New List(Of Token)
                    If k.Text <> "+" Then term.Add(k)
                ElseIf k.Text = "+" OrElse k.Text = "-" Then
                    acc = Join(acc, op, term) : term = Nothing : op = k.Text : expect = True
                Else
                    term.Add(k) : expect = True
                End If
            Else
                If Not expect Then flush()
                If term Is Nothing Then term = New List(Of Token)
                term.AddRange(u) : expect = False
            End If
        End While
        flush()
        Return r
    End Function

    Private Shared Function Join(ByVal acc As List(Of Token), ByVal oper As String, ByVal term As List(Of Token)) As List(Of Token)
        If acc Is Nothing Then Return term
        Dim r As New List(Of Token)
        If oper = "+" Then
            r.AddRange({W("tsql_add"), Op("(")}) : r.AddRange(acc) : r.Add(Op(",")) : r.AddRange(term) : r.Add(Op(")"))
        Else
            r.AddRange(acc) : r.Add(Op(oper)) : r.AddRange(term)
        End If
        Return r
    End Function

    ''' <summary>One operand or operator: a name with its dots, a call, a parenthesis, CASE … END, or one token.</summary>
    Private Shared Function Unit(ByVal o As List(Of Token), ByRef i As Integer) As List(Of Token)
        Dim s As Integer = i
        If o(i).IsOp("(") Then
            i = Close(o, i) + 1
        ElseIf o(i).IsWord("CASE") Then
            Dim d As Integer = 0
            Do
                If o(i).IsWord("CASE") Then d += 1
                If o(i).IsWord("END") Then d -= 1
                i += 1
            Loop Until d = 0 OrElse i >= o.Count
        ElseIf o(i).Kind = "w"c AndAlso i + 1 < o.Count AndAlso o(i + 1).IsOp("(") AndAlso Not Bounds.Contains(o(i).Text) Then
            i = Close(o, i + 1) + 1
        Else
            i += 1
        End If
        While i + 1 < o.Count AndAlso o(i).IsOp(".")
            i += 2
        End While
        Return o.GetRange(s, i - s)
    End Function
End Class
