' The stand-in for SQL Server, which cannot run here: runs a T-SQL batch or a stored procedure on SQLite,
' statement by statement, with the batch's variables bound as parameters.
Imports Microsoft.Data.Sqlite

Friend Class TSqlBatch
    Private ReadOnly Cn As SqliteConnection
    Private ReadOnly Tl As TSqlTranslator
    Public ReadOnly Vars As New Dictionary(Of String, Object)
    Private ReadOnly Types As New Dictionary(Of String, String)
    Private ReadOnly ParamNames As New List(Of String)
    Public ReadOnly Results As List(Of DataTable)
    ''' <summary>Rows changed by INSERT/UPDATE/DELETE while NOCOUNT is off; -1 when none was counted.</summary>
    Public Affected As Integer = -1
    ''' <summary>
    ''' Starts as a Long and takes whatever type the RETURN expression yields, where a SQL Server
    ''' procedure's return value is always an int.
    ''' </summary>
    Public ReturnValue As Object = 0L
    Private NoCount, Returned As Boolean
    Private Src As String
    Private Shared ReadOnly Starts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "ELSE", "BEGIN", "END", "WHILE", "RETURN", "PRINT", "EXEC",
        "EXECUTE", "CREATE", "ALTER", "DROP", "TRUNCATE", "WITH", "GO", "COMMIT", "ROLLBACK"}
    Private Const Objects As String = "__standin_objects"

    Public Sub New(ByVal cn As SqliteConnection)
        Me.Cn = cn : Results = New List(Of DataTable)
        Tl = New TSqlTranslator(Function(n) ObjectSource(n, "FUNCTION"))
        Vars("@__rowcount") = 0L
    End Sub

    Private Sub New(ByVal parent As TSqlBatch)
        Cn = parent.Cn : Results = parent.Results : Tl = parent.Tl : NoCount = parent.NoCount
        Vars("@__rowcount") = 0L
    End Sub

    Public Sub Run(ByVal sql As String)
        Src = sql
        Dim t As List(Of Token) = TSqlLexer.Tokenize(sql)
        Dim i As Integer = 0
        ' Statements run one at a time and the first error ends the batch, so statements before it
        ' keep their effects even after a syntax error. SQL Server compiles the whole batch first
        ' and runs none of it on a syntax error, yet goes on after many runtime errors such as a
        ' constraint violation.
        While i < t.Count : Stmt(t, i, True) : End While
    End Sub

    ''' <summary>Index where the statement starting at i ends: at ";" or at the next statement's first word.</summary>
    Private Shared Function StmtEnd(ByVal t As List(Of Token), ByVal i As Integer) As Integer
        Dim first As String = t(i).Upper
        Dim d As Integer = 0, cases As Integer = 0
        Dim seenSelect, seenValues, seenSet As Boolean
        For k As Integer = i + 1 To t.Count - 1
            Dim x As Token = t(k)
            If x.IsOp("(") Then
                d += 1
            ElseIf x.IsOp(")") Then
                d -= 1
            ElseIf d = 0 AndAlso x.IsOp(";") Then
                Return k
            ElseIf d = 0 AndAlso x.Kind = "w"c Then
                Dim u As String = x.Upper
                If u = "CASE" Then
                    cases += 1
                ElseIf u = "END" AndAlso cases > 0 Then
                    cases -= 1
                ElseIf u = "VALUES" Then
                    seenValues = True
                ElseIf cases = 0 AndAlso Starts.Contains(u) Then
                    Dim p As Token = t(k - 1)
                    If u = "SELECT" AndAlso p.IsWord("UNION", "ALL", "EXCEPT", "INTERSECT") Then Continue For
                    If u = "SELECT" AndAlso first = "INSERT" AndAlso Not seenSelect AndAlso Not seenValues Then seenSelect = True : Continue For
                    If first = "WITH" AndAlso (u = "SELECT" OrElse u = "INSERT" OrElse u = "UPDATE" OrElse u = "DELETE") Then first = u : Continue For
                    If u = "SET" AndAlso first = "UPDATE" AndAlso Not seenSet Then seenSet = True : Continue For
                    If u = "WITH" AndAlso k + 1 < t.Count AndAlso t(k + 1).IsOp("(") Then Continue For
                    Return k
                End If
            End If
        Next
        Return t.Count
    End Function

    Private Sub Stmt(ByVal t As List(Of Token), ByRef i As Integer, ByVal ex As Boolean)
        ex = ex AndAlso Not Returned
        Dim k As Token = t(i)
        If k.IsOp(";") Then i += 1 : Return
        Dim e As Integer
        Select Case k.Upper
            Case "BEGIN"
                ' BEGIN TRAN here, and COMMIT and ROLLBACK below, are skipped, so no transaction
                ' opens and ROLLBACK undoes nothing, while SQL Server would roll the changes back.
                If i + 1 < t.Count AndAlso t(i + 1).IsWord("TRAN", "TRANSACTION") Then i += 2 : Return
                i += 1
                While Not t(i).IsWord("END")
                    Stmt(t, i, ex)
                    If i >= t.Count Then Throw New StandInException("Incorrect syntax: BEGIN without END.")
                End While
                i += 1
            Case "IF"
                e = StmtEnd(t, i)
                Dim c As Boolean = ex AndAlso Truth(Scalar(Condition(t.GetRange(i + 1, e - i - 1))))
                i = e : Stmt(t, i, c)
                If i < t.Count AndAlso t(i).IsWord("ELSE") Then i += 1 : Stmt(t, i, ex AndAlso Not c)
            Case "DECLARE"
                e = StmtEnd(t, i)
                For Each d As List(Of Token) In TSqlTranslator.Split(t.GetRange(i + 1, e - i - 1))
                    Dim j As Integer = If(d(1).IsWord("AS"), 2, 1)
                    Dim eq As Integer = d.FindIndex(Function(x) x.IsOp("="))
                    If eq < 0 Then eq = d.Count
                    Dim nm As String = d(0).Text
                    Types(nm) = TSqlTranslator.Render(d.GetRange(j, eq - j))
                    If ex OrElse Not Vars.ContainsKey(nm) Then Vars(nm) = DBNull.Value
                    If ex AndAlso eq < d.Count Then Assign(nm, Scalar(d.GetRange(eq + 1, d.Count - eq - 1)))
                Next
                i = e
            Case "SET"
                e = StmtEnd(t, i)
                If t(i + 1).Kind = "v"c Then
                    Dim op As String = t(i + 2).Text
                    Dim expr As List(Of Token) = t.GetRange(i + 3, e - i - 3)
                    If op.Length = 2 Then expr = New List(Of Token) From {t(i + 1), TSqlTranslator.Op(op.Substring(0, 1)), TSqlTranslator.Op("(")}.Concat(expr).Concat({TSqlTranslator.Op(")")}).ToList()
                    ' SET @v leaves @@ROWCOUNT as it was, where SQL Server sets it to 1.
                    If ex Then Assign(t(i + 1).Text, Scalar(expr))
                ElseIf t(i + 1).IsWord("NOCOUNT") AndAlso ex Then
                    NoCount = t(i + 2).IsWord("ON")
                End If
                i = e
            Case "SELECT"
                e = StmtEnd(t, i)
                If ex Then
                    If Not SelectAssign(t.GetRange(i, e - i)) Then RunSql(t.GetRange(i, e - i))
                End If
                i = e
            Case "RETURN"
                e = StmtEnd(t, i)
                If ex Then
                    If e > i + 1 Then ReturnValue = Scalar(t.GetRange(i + 1, e - i - 1))
                    Returned = True
                End If
                i = e
            Case "EXEC", "EXECUTE"
                e = StmtEnd(t, i)
                If ex Then Exec(t.GetRange(i + 1, e - i - 1))
                i = e
            Case "CREATE", "ALTER"
                Dim j As Integer = i + 1
                If t(j).IsWord("OR") Then j += 2
                Select Case t(j).Upper
                    Case "PROC", "PROCEDURE", "FUNCTION"
                        ' The text is stored and checked only when called. CREATE replaces an
                        ' existing procedure or function and ALTER creates a missing one, where
                        ' SQL Server reports an error for each and also requires the statement to
                        ' begin its batch.
                        If ex Then Save(NameAt(t, j + 1), If(t(j).IsWord("FUNCTION"), "FUNCTION", "PROCEDURE"), Src.Substring(k.Pos))
                        i = t.Count
                    Case "VIEW"
                        Dim a As Integer = TSqlTranslator.IndexAt0(t, "AS", j)
                        If ex Then
                            Dim nm As String = New Token("q"c, NameAt(t, j + 1)).Sql()
                            ' Dropping the view first lets CREATE VIEW replace an existing one,
                            ' where SQL Server reports that the object already exists.
                            Execute("DROP VIEW IF EXISTS " & nm)
                            Execute("CREATE VIEW " & nm & " AS " & TSqlTranslator.Render(Tl.Tr(t.GetRange(a + 1, t.Count - a - 1))))
                        End If
                        i = t.Count
                    Case "TABLE"
                        e = StmtEnd(t, i)
                        If ex AndAlso k.IsWord("CREATE") Then
                            Execute(Tl.CreateTable(t.GetRange(i, e - i)))
                        ElseIf ex Then
                            RunSql(t.GetRange(i, e - i))
                        End If
                        i = e
                    Case Else ' CREATE [UNIQUE] [NONCLUSTERED] INDEX … ON t (cols)
                        e = StmtEnd(t, i)
                        ' Only the text up to the column list is kept, so INCLUDE, a WHERE filter
                        ' and WITH options are lost and a filtered index here covers every row;
                        ' CLUSTERED and NONCLUSTERED are dropped too.
                        Dim idx As List(Of Token) = t.GetRange(i, e - i).Where(Function(x) Not x.IsWord("CLUSTERED", "NONCLUSTERED")).ToList()
                        Dim g As Integer = idx.FindIndex(Function(x) x.IsOp("("))
                        If g >= 0 Then idx = idx.GetRange(0, TSqlTranslator.Close(idx, g) + 1)
                        If ex Then Execute(TSqlTranslator.Render(Tl.Tr(idx)))
                        i = e
                End Select
            Case "DROP"
                e = StmtEnd(t, i)
                If t(i + 1).IsWord("PROC", "PROCEDURE", "FUNCTION") Then
                    If ex Then
                        Dim n As Integer = If(t(i + 2).IsWord("IF"), i + 4, i + 2)
                        If Not Delete(NameAt(t, n)) AndAlso n = i + 2 Then Throw New StandInException("Cannot drop '" & NameAt(t, n) & "': it does not exist.")
                    End If
                ElseIf ex Then
                    RunSql(t.GetRange(i, e - i))
                End If
                i = e
            ' PRINT sends no message and GO is passed over, where SQL Server sends PRINT's text as
            ' an informational message and rejects GO, which only client tools treat as a batch
            ' separator.
            Case "PRINT", "GO", "COMMIT", "ROLLBACK"
                i = StmtEnd(t, i)
            Case Else
                e = StmtEnd(t, i)
                If ex Then RunSql(t.GetRange(i, e - i))
                i = e
        End Select
    End Sub

    ''' <summary>The tokens of IF's condition as a 1/0 value.</summary>
    Private Shared Function Condition(ByVal c As List(Of Token)) As List(Of Token)
        Dim r As New List(Of Token) From {TSqlTranslator.W("CASE"), TSqlTranslator.W("WHEN")}
        r.AddRange(c)
        r.AddRange({TSqlTranslator.W("THEN"), New Token("n"c, "1"), TSqlTranslator.W("ELSE"), New Token("n"c, "0"), TSqlTranslator.W("END")})
        Return r
    End Function

    Private Shared Function Truth(ByVal v As Object) As Boolean
        Return Not TSqlValues.IsNull(v) AndAlso Convert.ToDouble(TSqlValues.Number(v)) <> 0
    End Function

    ''' <summary>A name at index i ([dbo].[X], dbo.X or X) without its schema.</summary>
    Private Shared Function NameAt(ByVal t As List(Of Token), ByVal i As Integer) As String
        While i + 2 < t.Count AndAlso t(i + 1).IsOp(".")
            i += 2
        End While
        Return t(i).Text
    End Function

    Private Sub Assign(ByVal nm As String, ByVal v As Object)
        If Not Vars.ContainsKey(nm) Then Throw New StandInException("Must declare the scalar variable """ & nm & """.")
        Dim tp As String = Nothing
        Vars(nm) = If(Types.TryGetValue(nm, tp), TSqlValues.ConvertTo(tp, v), v)
    End Sub

    ''' <summary>SELECT @a = x, @b = y FROM …: the values of the last row go to the variables.</summary>
    Private Function SelectAssign(ByVal s As List(Of Token)) As Boolean
        Dim j As Integer = 1
        If s(j).IsWord("DISTINCT") Then j += 1
        If s(j).IsWord("TOP") Then j = If(s(j + 1).IsOp("("), TSqlTranslator.Close(s, j + 1) + 1, j + 2)
        If Not (s(j).Kind = "v"c AndAlso j + 1 < s.Count AndAlso s(j + 1).Kind = "o"c AndAlso s(j + 1).Text.EndsWith("=")) Then Return False
        Dim e As Integer = s.Count
        For Each w As String In {"FROM", "WHERE", "GROUP", "ORDER", "HAVING", "UNION"}
            Dim x As Integer = TSqlTranslator.IndexAt0(s, w, j)
            If x >= 0 AndAlso x < e Then e = x
        Next
        Dim q As New List(Of Token)(s.GetRange(0, j))
        Dim names As New List(Of String)
        For Each it As List(Of Token) In TSqlTranslator.Split(s.GetRange(j, e - j))
            If q.Count > j Then q.Add(TSqlTranslator.Op(","))
            names.Add(it(0).Text)
            If it(1).Text.Length = 2 Then q.AddRange({it(0), TSqlTranslator.Op(it(1).Text.Substring(0, 1)), TSqlTranslator.Op("(")})
            q.AddRange(it.Skip(2))
            If it(1).Text.Length = 2 Then q.Add(TSqlTranslator.Op(")"))
        Next
        q.AddRange(s.Skip(e))
        Dim rows As List(Of Object()) = Query(Tl.Statement(q), q)
        If rows.Count > 0 Then
            For c As Integer = 0 To names.Count - 1 : Assign(names(c), rows(rows.Count - 1)(c)) : Next
        End If
        Vars("@__rowcount") = CLng(rows.Count)
        Return True
    End Function

    ''' <summary>The value of an expression.</summary>
    Private Function Scalar(ByVal e As List(Of Token)) As Object
        Dim s As New List(Of Token) From {TSqlTranslator.W("SELECT")}
        s.AddRange(e)
        Dim rows As List(Of Object()) = Query(TSqlTranslator.Render(Tl.Tr(s)), s)
        Return If(rows.Count = 0, DBNull.Value, rows(0)(0))
    End Function

    Private Function Command(ByVal sql As String, ByVal src As List(Of Token)) As SqliteCommand
        Dim cmd As SqliteCommand = Cn.CreateCommand()
        cmd.CommandText = sql
        For Each x As Token In src
            If x.Kind <> "v"c Then Continue For
            Dim nm As String = If(x.Text = "@@rowcount", "@__rowcount", x.Text)
            If nm.StartsWith("@@") OrElse cmd.Parameters.Contains(nm) Then Continue For
            If Not Vars.ContainsKey(nm) Then Throw New StandInException("Must declare the scalar variable """ & nm & """.")
            cmd.Parameters.AddWithValue(nm, Vars(nm))
        Next
        Return cmd
    End Function

    Private Function Query(ByVal sql As String, ByVal src As List(Of Token)) As List(Of Object())
        Dim rows As New List(Of Object())
        Using cmd As SqliteCommand = Command(sql, src)
            Using rd As SqliteDataReader = Wrap(Function() cmd.ExecuteReader(), sql)
                While rd.Read()
                    Dim v(rd.FieldCount - 1) As Object
                    rd.GetValues(v)
                    rows.Add(v)
                End While
            End Using
        End Using
        Return rows
    End Function

    Private Function Wrap(Of T)(ByVal f As Func(Of T), ByVal sql As String) As T
        Try
            Return f()
        Catch err As SqliteException
            Throw New StandInException(err.Message & " in: " & sql, err)
        End Try
    End Function

    Private Sub Execute(ByVal sql As String)
        Using cmd As SqliteCommand = Cn.CreateCommand()
            cmd.CommandText = sql
            Wrap(Function() cmd.ExecuteNonQuery(), sql)
        End Using
    End Sub

    ''' <summary>A query or INSERT/UPDATE/DELETE: a query's rows become a result set, changed rows are counted.</summary>
    Private Sub RunSql(ByVal s As List(Of Token))
        Dim sql As String = Tl.Statement(s)
        Dim kind As String = ""
        Dim d As Integer = 0
        For Each x As Token In s
            If x.IsOp("(") Then d += 1
            If x.IsOp(")") Then d -= 1
            If d = 0 AndAlso x.IsWord("SELECT", "INSERT", "UPDATE", "DELETE", "TRUNCATE") Then kind = x.Upper : Exit For
        Next
        Using cmd As SqliteCommand = Command(sql, s)
            Using rd As SqliteDataReader = Wrap(Function() cmd.ExecuteReader(), sql)
                If rd.FieldCount > 0 Then
                    Dim dt As DataTable = StandInResults.Load(rd, Hints(s))
                    Results.Add(dt)
                    Vars("@__rowcount") = CLng(dt.Rows.Count)
                ElseIf kind <> "" AndAlso kind <> "SELECT" Then
                    Vars("@__rowcount") = CLng(rd.RecordsAffected)
                    If Not NoCount Then Affected = Math.Max(Affected, 0) + rd.RecordsAffected
                End If
            End Using
        End Using
    End Sub

    ''' <summary>The T-SQL type of each item of the SELECT list that CAST, CONVERT or a declared variable gives one
    ''' (also inside ISNULL/COALESCE), as SQLite declares no type for them; "*" for an item with a *.</summary>
    Private Function Hints(ByVal s As List(Of Token)) As String()
        Dim j As Integer = TSqlTranslator.IndexAt0(s, "SELECT", 0) + 1
        If j = 0 Then Return Nothing
        If s(j).IsWord("DISTINCT", "ALL") Then j += 1
        If s(j).IsWord("TOP") Then j = If(s(j + 1).IsOp("("), TSqlTranslator.Close(s, j + 1) + 1, j + 2)
        Dim e As Integer = s.Count
        For Each w As String In {"FROM", "INTO", "WHERE", "GROUP", "ORDER", "UNION"}
            Dim x As Integer = TSqlTranslator.IndexAt0(s, w, j)
            If x >= 0 AndAlso x < e Then e = x
        Next
        Dim items As List(Of List(Of Token)) = TSqlTranslator.Split(s.GetRange(j, e - j))
        Dim r(items.Count - 1) As String
        For n As Integer = 0 To items.Count - 1
            Dim it As List(Of Token) = items(n)
            If TSqlTranslator.IndexAt0(it, "*", 0) >= 0 Then r(n) = "*" : Continue For
            Dim k As Integer = 0
            While k + 2 < it.Count AndAlso it(k).IsWord("ISNULL", "COALESCE") AndAlso it(k + 1).IsOp("(")
                k += 2
            End While
            Dim tp As String = Nothing
            If it(k).Kind = "v"c Then
                Types.TryGetValue(it(k).Text, tp)
            ElseIf k + 2 < it.Count AndAlso it(k + 1).IsOp("(") AndAlso it(k).IsWord("CONVERT", "TRY_CONVERT") Then
                tp = it(k + 2).Text
            ElseIf k + 2 < it.Count AndAlso it(k + 1).IsOp("(") AndAlso it(k).IsWord("CAST", "TRY_CAST") Then
                Dim c As Integer = TSqlTranslator.Close(it, k + 1)
                tp = it(it.FindLastIndex(c, c - k, Function(x) x.IsWord("AS")) + 1).Text
            End If
            If tp IsNot Nothing Then r(n) = tp.Split("("c)(0).Trim()
        Next
        Return r
    End Function

    Private Function ObjectSource(ByVal name As String, ByVal kind As String) As String
        Try
            Using cmd As SqliteCommand = Cn.CreateCommand()
                cmd.CommandText = "SELECT src FROM " & Objects & " WHERE name = @n COLLATE NOCASE AND kind = @k"
                cmd.Parameters.AddWithValue("@n", name)
                cmd.Parameters.AddWithValue("@k", kind)
                Return TryCast(cmd.ExecuteScalar(), String)
            End Using
        Catch err As SqliteException
            Return Nothing
        End Try
    End Function

    Private Sub Save(ByVal name As String, ByVal kind As String, ByVal source As String)
        Execute("CREATE TABLE IF NOT EXISTS " & Objects & " (name TEXT PRIMARY KEY COLLATE NOCASE, kind TEXT, src TEXT)")
        Using cmd As SqliteCommand = Cn.CreateCommand()
            cmd.CommandText = "INSERT OR REPLACE INTO " & Objects & " (name, kind, src) VALUES (@n, @k, @s)"
            cmd.Parameters.AddWithValue("@n", name)
            cmd.Parameters.AddWithValue("@k", kind)
            cmd.Parameters.AddWithValue("@s", source)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Delete(ByVal name As String) As Boolean
        If ObjectSource(name, "PROCEDURE") Is Nothing AndAlso ObjectSource(name, "FUNCTION") Is Nothing Then Return False
        Using cmd As SqliteCommand = Cn.CreateCommand()
            cmd.CommandText = "DELETE FROM " & Objects & " WHERE name = @n COLLATE NOCASE"
            cmd.Parameters.AddWithValue("@n", name)
            cmd.ExecuteNonQuery()
        End Using
        Return True
    End Function

    ''' <summary>EXEC [@r =] proc [@p =] value [OUTPUT], …</summary>
    Private Sub Exec(ByVal t As List(Of Token))
        Dim retVar As String = Nothing, j As Integer = 0
        If t(0).Kind = "v"c AndAlso t(1).IsOp("=") Then retVar = t(0).Text : j = 2
        Dim name As String = NameAt(t, j)
        While j + 1 < t.Count AndAlso t(j + 1).IsOp(".") : j += 2 : End While
        Dim args As New List(Of KeyValuePair(Of String, Object))
        Dim outs As New Dictionary(Of String, String)
        If j + 1 < t.Count Then
            For Each a As List(Of Token) In TSqlTranslator.Split(t.GetRange(j + 1, t.Count - j - 1))
                Dim nm As String = Nothing
                If a.Count > 2 AndAlso a(0).Kind = "v"c AndAlso a(1).IsOp("=") Then nm = a(0).Text : a = a.Skip(2).ToList()
                If a(a.Count - 1).IsWord("OUTPUT", "OUT") Then
                    a.RemoveAt(a.Count - 1)
                    outs(If(nm, "#" & args.Count)) = a(0).Text
                End If
                args.Add(New KeyValuePair(Of String, Object)(nm, Scalar(a)))
            Next
        End If
        Dim child As TSqlBatch = CallProc(name, args)
        For Each o As KeyValuePair(Of String, String) In outs
            ' A caller's OUTPUT takes the value even when the procedure did not declare that
            ' parameter OUTPUT, where SQL Server raises an error.
            Assign(o.Value, child.Vars(If(o.Key.StartsWith("#"), child.ParamNames(CInt(o.Key.Substring(1))), o.Key)))
        Next
        If retVar IsNot Nothing Then Assign(retVar, child.ReturnValue)
    End Sub

    ''' <summary>Runs a stored procedure: args by name (with @) or, with no name, by position; the defaults for the rest.</summary>
    Public Function CallProc(ByVal name As String, ByVal args As List(Of KeyValuePair(Of String, Object))) As TSqlBatch
        Dim nm As String = NameAt(TSqlLexer.Tokenize(name), 0)
        Dim source As String = ObjectSource(nm, "PROCEDURE")
        If source Is Nothing Then Throw New StandInException("Could not find stored procedure '" & name & "'.")
        Dim t As List(Of Token) = TSqlLexer.Tokenize(source)
        Dim i As Integer = t.FindIndex(Function(x) x.IsWord("PROC", "PROCEDURE")) + 1
        While t(i + 1).IsOp(".") : i += 2 : End While
        i += 1
        Dim child As New TSqlBatch(Me)
        child.Src = source
        Dim given As New Dictionary(Of String, Object)
        For n As Integer = 0 To args.Count - 1
            If args(n).Key IsNot Nothing Then given(args(n).Key.ToLowerInvariant()) = args(n).Value
        Next
        Dim paren As Boolean = t(i).IsOp("(")
        If paren Then i += 1
        Dim pos As Integer = 0
        While t(i).Kind = "v"c
            Dim p As String = t(i).Text
            i += 1
            If t(i).IsWord("AS") Then i += 1
            Dim s As Integer = i, d As Integer = 0, eq As Integer = -1
            While d > 0 OrElse Not (t(i).IsOp(",") OrElse t(i).IsWord("AS", "OUT", "OUTPUT", "READONLY", "WITH") OrElse (paren AndAlso t(i).IsOp(")")))
                If t(i).IsOp("(") Then d += 1
                If t(i).IsOp(")") Then d -= 1
                If d = 0 AndAlso t(i).IsOp("=") Then eq = i
                i += 1
            End While
            child.Types(p) = TSqlTranslator.Render(t.GetRange(s, If(eq < 0, i, eq) - s))
            child.Vars(p) = DBNull.Value
            child.ParamNames.Add(p)
            ' A parameter with no argument and no default is left NULL and extra positional
            ' arguments are ignored, where SQL Server reports a missing parameter or too many
            ' arguments.
            If given.ContainsKey(p) Then
                child.Assign(p, given(p)) : given.Remove(p)
            ElseIf pos < args.Count AndAlso args(pos).Key Is Nothing Then
                child.Assign(p, args(pos).Value)
            ElseIf eq >= 0 Then
                child.Assign(p, child.Scalar(t.GetRange(eq + 1, i - eq - 1)))
            End If
            pos += 1
            While t(i).IsWord("OUT", "OUTPUT", "READONLY") : i += 1 : End While
            If t(i).IsOp(",") Then i += 1
        End While
        If given.Count > 0 Then Throw New StandInException("'" & given.Keys.First() & "' is not a parameter for procedure '" & nm & "'.")
        i = t.FindIndex(i, Function(x) x.IsWord("AS")) + 1
        While i < t.Count : child.Stmt(t, i, True) : End While
        If child.Affected >= 0 Then Affected = Math.Max(Affected, 0) + child.Affected
        Return child
    End Function
End Class
