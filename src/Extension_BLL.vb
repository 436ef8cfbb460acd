''' <summary>
''' Adds a column to a DataTable, String by default, unless one with that name exists, storing
''' caption and width together in Caption as "caption;width", e.g. "Name;-1".
''' </summary>
Friend Module Extension_BLL
    Public Sub AddColumn(dt As DataTable, columnName As String, Optional dataType As Type = Nothing, Optional caption As String = "", Optional _width As Double = -1)
        Dim DtTbColumn As DataColumn = New DataColumn()
        DtTbColumn.ColumnName = columnName
        If dataType Is Nothing Then
            DtTbColumn.DataType = GetType(String)
        Else
            DtTbColumn.DataType = dataType
        End If

        DtTbColumn.Caption = caption & ";" & _width.ToString
        If Not dt.Columns.Contains(columnName) Then
            dt.Columns.Add(DtTbColumn)
        End If
    End Sub

End Module
