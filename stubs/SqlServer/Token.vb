' The stand-in for SQL Server, which cannot run here: one token of T-SQL text.
Friend Class Token
    ''' <summary>w word, q quoted name, s string, n number, v variable, o operator, r raw SQLite text.</summary>
    Public Kind As Char
    Public Text As String
    Public Pos As Integer

    Public Sub New(ByVal k As Char, ByVal t As String, Optional ByVal p As Integer = -1)
        Kind = k : Text = t : Pos = p
    End Sub

    Public Function IsWord(ByVal ParamArray names() As String) As Boolean
        If Kind <> "w"c Then Return False
        For Each n As String In names
            If String.Equals(Text, n, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public Function IsOp(ByVal s As String) As Boolean
        Return Kind = "o"c AndAlso Text = s
    End Function

    Public ReadOnly Property IsName As Boolean
        Get
            Return Kind = "w"c OrElse Kind = "q"c
        End Get
    End Property

    Public ReadOnly Property Upper As String
        Get
            Return If(Kind = "w"c, Text.ToUpperInvariant(), "")
        End Get
    End Property

    Public Function Sql() As String
        If Kind = "q"c OrElse (Kind = "w"c AndAlso Text.StartsWith("#")) Then Return """" & Text.Replace("""", """""") & """"
        If Kind = "s"c Then Return "'" & Text.Replace("'", "''") & "'"
        Return Text
    End Function
End Class
