' The stand-in for SQL Server, which cannot run here: the T-SQL functions, collations and LIKE that SQLite
' lacks, registered on each connection.
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>
''' Register gives one SQLite connection the collations TSQL_CI and TSQL_DT, plus the like and
''' tsql_* functions that translated statements call, with a second overload where an argument is
''' optional.
''' </summary>
Friend Module TSqlFunctions
    Private ReadOnly LikeCache As New Concurrent.ConcurrentDictionary(Of String, Regex)

    Public Sub Register(ByVal cn As SqliteConnection)
        ' Text compares as SQL Server's default collation: without regard to case or trailing spaces.
        cn.CreateCollation("TSQL_CI", Function(a As String, b As String) String.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), StringComparison.InvariantCultureIgnoreCase))
        ' Dates compare as dates, whatever text form a literal gives them.
        cn.CreateCollation("TSQL_DT", AddressOf CompareDates)
        cn.CreateFunction(Of Object, Object, Object)("like", Function(p, s) [Like](p, s, Nothing), True)
        cn.CreateFunction(Of Object, Object, Object, Object)("like", AddressOf [Like], True)
        cn.CreateFunction(Of Object, Object, Object)("tsql_add", AddressOf Add, True)
        cn.CreateFunction(Of String, Object, Object)("tsql_convert", Function(t, v) ConvertTo(t, v), True)
        cn.CreateFunction(Of String, Object, Object, Object)("tsql_convert", AddressOf ConvertTo, True)
        cn.CreateFunction(Of Object, Object)("tsql_len", Function(s) If(IsNull(s), Nothing, CObj(CLng(Str(s).TrimEnd(" "c).Length))), True)
        cn.CreateFunction(Of Object, Object, Object)("tsql_left", Function(s, n) If(IsNull(s) OrElse IsNull(n), Nothing, Str(s).Substring(0, Math.Min(CInt(n), Str(s).Length))), True)
        cn.CreateFunction(Of Object, Object, Object)("tsql_right", Function(s, n) If(IsNull(s) OrElse IsNull(n), Nothing, Str(s).Substring(Math.Max(0, Str(s).Length - CInt(n)))), True)
        cn.CreateFunction(Of Object, Object, Object)("tsql_charindex", Function(f, s) CharIndex(f, s, 1L), True)
        cn.CreateFunction(Of Object, Object, Object, Object)("tsql_charindex", AddressOf CharIndex, True)
        Using cmd As SqliteCommand = cn.CreateCommand()
            cmd.CommandText = "PRAGMA synchronous = OFF; PRAGMA journal_mode = MEMORY"
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Str(ByVal v As Object) As String
        Return If(TypeOf v Is Double, CDbl(v).ToString(Inv), Convert.ToString(v, Inv))
    End Function

    ''' <summary>
    ''' Text of equal length, or text that TryDate does not read, compares ordinally, so two dates
    ''' written in different forms of the same length do not compare as dates, unlike SQL Server.
    ''' </summary>
    Private Function CompareDates(ByVal a As String, ByVal b As String) As Integer
        Dim x, y As Date
        If a.Length <> b.Length AndAlso TryDate(a, x) AndAlso TryDate(b, y) Then Return x.CompareTo(y)
        Return String.CompareOrdinal(a, b)
    End Function

    ''' <summary>T-SQL LIKE: % _ and [sets], without regard to case. SQLite passes the pattern first.</summary>
    Private Function [Like](ByVal p As Object, ByVal s As Object, ByVal esc As Object) As Object
        If IsNull(p) OrElse IsNull(s) Then Return Nothing
        Dim pattern As String = Str(p), e As String = If(IsNull(esc), "", Str(esc))
        Dim rx As Regex = LikeCache.GetOrAdd(pattern & ChrW(0) & e, Function(key)
            Dim sb As New Text.StringBuilder("^")
            Dim i As Integer = 0
            While i < pattern.Length
                Dim c As Char = pattern(i)
                If e <> "" AndAlso c = e(0) AndAlso i + 1 < pattern.Length Then
                    i += 1 : sb.Append(Regex.Escape(pattern(i).ToString()))
                ElseIf c = "%"c Then
                    sb.Append(".*")
                ElseIf c = "_"c Then
                    sb.Append(".")
                ElseIf c = "["c AndAlso pattern.IndexOf("]"c, i + 1) > i + 1 Then
                    Dim j As Integer = pattern.IndexOf("]"c, i + 1)
                    Dim body As String = pattern.Substring(i + 1, j - i - 1)
                    If body.StartsWith("^") Then body = "^" & body.Substring(1).Replace("\", "\\") Else body = body.Replace("\", "\\").Replace("^", "\^")
                    sb.Append("[").Append(body).Append("]")
                    i = j
                Else
                    sb.Append(Regex.Escape(c.ToString()))
                End If
                i += 1
            End While
            Return New Regex(sb.Append("$").ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
        End Function)
        Return If(rx.IsMatch(Str(s)), 1L, 0L)
    End Function

    ''' <summary>T-SQL +: text joined to text, else numbers added (a date plus a number adds days).</summary>
    Private Function Add(ByVal a As Object, ByVal b As Object) As Object
        If IsNull(a) OrElse IsNull(b) Then Return Nothing
        If TypeOf a Is String AndAlso TypeOf b Is String Then Return CStr(a) & CStr(b)
        Dim d As Date
        If IsCanonicalDate(a) AndAlso TryDate(a, d) Then Return DateText(d.AddDays(Convert.ToDouble(Number(b))))
        If IsCanonicalDate(b) AndAlso TryDate(b, d) Then Return DateText(d.AddDays(Convert.ToDouble(Number(a))))
        Dim x As Object = Number(a), y As Object = Number(b)
        If TypeOf x Is Long AndAlso TypeOf y Is Long Then Return CLng(x) + CLng(y)
        Return Convert.ToDouble(x) + Convert.ToDouble(y)
    End Function

    ''' <summary>
    ''' The match ignores case whatever the collation, and an empty search string gives its start
    ''' position rather than the 0 that SQL Server's CHARINDEX returns.
    ''' </summary>
    Private Function CharIndex(ByVal f As Object, ByVal s As Object, ByVal start As Object) As Object
        If IsNull(f) OrElse IsNull(s) Then Return Nothing
        Dim st As Integer = Math.Max(0, If(IsNull(start), 1, CInt(start)) - 1)
        Dim text As String = Str(s)
        If st > text.Length Then Return 0L
        Return CLng(text.IndexOf(Str(f), st, StringComparison.OrdinalIgnoreCase) + 1)
    End Function
End Module
