' The stand-in for SQL Server, which cannot run here: splits T-SQL text into tokens.
Imports System.Text

''' <summary>
''' Tokenize walks the text once, tagging each token with a kind letter and a start offset and
''' dropping whitespace and comments.
''' </summary>
Friend Module TSqlLexer
    Private ReadOnly TwoCharOps() As String = {"<=", ">=", "<>", "!=", "||", "+=", "-=", "*=", "/="}

    Public Function Tokenize(ByVal sql As String) As List(Of Token)
        Dim t As New List(Of Token)
        Dim i As Integer = 0, n As Integer = sql.Length
        While i < n
            Dim c As Char = sql(i), s As Integer = i
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e As Integer = sql.IndexOf("*/", i + 2)
                i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                t.Add(New Token("s"c, Quoted(sql, i, "'"c), s))
            ElseIf c = "["c OrElse c = """"c Then
                t.Add(New Token("q"c, Quoted(sql, i, If(c = "["c, "]"c, """"c)), s))
            ElseIf c = "@"c OrElse c = "#"c OrElse c = "_"c OrElse Char.IsLetter(c) Then
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_@#$".Contains(sql(i)))
                    i += 1
                End While
                Dim w As String = sql.Substring(s, i - s)
                If c = "@"c Then t.Add(New Token("v"c, w.ToLowerInvariant(), s)) Else t.Add(New Token("w"c, w, s))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "."c OrElse
                        ((sql(i) = "+"c OrElse sql(i) = "-"c) AndAlso (sql(i - 1) = "e"c OrElse sql(i - 1) = "E"c) AndAlso Not sql.Substring(s, i - s).StartsWith("0x")))
                    i += 1
                End While
                t.Add(New Token("n"c, sql.Substring(s, i - s), s))
            ElseIf i + 1 < n AndAlso Array.IndexOf(TwoCharOps, sql.Substring(i, 2)) >= 0 Then
                t.Add(New Token("o"c, sql.Substring(i, 2), s)) : i += 2
            Else
                t.Add(New Token("o"c, c.ToString(), s)) : i += 1
            End If
        End While
        Return t
    End Function

    ''' <summary>Reads a quoted string or name starting at the opening quote; a doubled closing quote stands for one.</summary>
    Private Function Quoted(ByVal sql As String, ByRef i As Integer, ByVal close As Char) As String
        Dim sb As New StringBuilder
        i += 1
        Do
            If i >= sql.Length Then Throw New StandInException("Unclosed quotation mark in: " & sql)
            If sql(i) = close Then
                If i + 1 < sql.Length AndAlso sql(i + 1) = close Then
                    sb.Append(close) : i += 2
                Else
                    i += 1 : Return sb.ToString()
                End If
            Else
                sb.Append(sql(i)) : i += 1
            End If
        Loop
    End Function
End Module
