' The stand-in for SQL Server, which cannot run here: a query's rows as a DataTable typed as SQL Server types them.
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Friend Module StandInResults
    ''' <summary>Column types from the declared T-SQL type (BIT → Boolean, INT → Int32, DATETIME → DateTime, …), else from the values.
    ''' hints give the declared types of expressions. Unnamed columns are Column1, Column2, …; a repeated name gets a number, as a DataAdapter names them.</summary>
    Public Function Load(ByVal rd As SqliteDataReader, ByVal hints() As String) As DataTable
        Dim n As Integer = rd.FieldCount
        Dim decl(n - 1) As String
        For c As Integer = 0 To n - 1
            Try
                decl(c) = rd.GetDataTypeName(c)
            Catch err As InvalidOperationException
                decl(c) = ""
            End Try
        Next
        Dim rows As New List(Of Object())
        While rd.Read()
            Dim v(n - 1) As Object
            rd.GetValues(v)
            rows.Add(v)
        End While
        Dim dt As New DataTable
        Dim unnamed As Integer = 0
        For c As Integer = 0 To n - 1
            Dim tp As Type = TSqlValues.DeclaredType(decl(c))
            If tp Is Nothing AndAlso hints IsNot Nothing Then ' the items before a * give the first columns, those after it the last
                Dim first As Integer = Array.IndexOf(hints, "*"), back As Integer = n - 1 - c
                If first < 0 OrElse c < first Then
                    If c < hints.Length Then tp = TSqlValues.DeclaredType(If(hints(c), ""))
                ElseIf back < hints.Length - 1 - Array.LastIndexOf(hints, "*") Then
                    tp = TSqlValues.DeclaredType(If(hints(hints.Length - 1 - back), ""))
                End If
            End If
            If tp Is Nothing Then tp = TSqlValues.ValueType(rows, c)
            Dim name As String = rd.GetName(c)
            If Regex.IsMatch(name, "^[\d.]+$|[()'@+*/%=<>|]|\s-\s") OrElse name = "" Then unnamed += 1 : name = "Column" & unnamed
            Dim nm As String = name, k As Integer = 0
            While dt.Columns.Contains(nm)
                k += 1 : nm = name & k
            End While
            dt.Columns.Add(nm, tp)
        Next
        For Each v As Object() In rows
            For c As Integer = 0 To n - 1
                v(c) = TSqlValues.AsType(v(c), dt.Columns(c).DataType)
            Next
            dt.Rows.Add(v)
        Next
        dt.AcceptChanges()
        Return dt
    End Function
End Module
