''' <summary>Departments in dmBomon.</summary>
Public Class Bo_mon_DAL

    Public Function SelectAll() As List(Of Bo_mon_model)
        ' ISNULL turns a missing ID_khoa into 0, so the Integer property never receives DBNull;
        ' rows come back sorted by department name, not by ID.
        Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable("SELECT ID_bm, Bo_mon, ISNULL(ID_khoa, 0) AS ID_khoa FROM dmBomon ORDER BY Bo_mon")
        Dim list As New List(Of Bo_mon_model)
        For Each dr As DataRow In dt.Rows
            list.Add(New Bo_mon_model With {.ID_bm = dr("ID_bm"), .Bo_mon = dr("Bo_mon"), .ID_khoa = dr("ID_khoa")})
        Next
        Return list
    End Function

    Private Function ToParams(ByVal obj As Bo_mon_model) As SqlClient.SqlParameter()
        Return {New SqlClient.SqlParameter("@ID_bm", obj.ID_bm), New SqlClient.SqlParameter("@Bo_mon", obj.Bo_mon), New SqlClient.SqlParameter("@ID_khoa", obj.ID_khoa)}
    End Function

    ''' <summary>Returns the new department's ID_bm.</summary>
    Public Function Insert(ByVal obj As Bo_mon_model) As Integer
        ' The second statement returns the identity just created, and ExecuteScalar reads that
        ' first value so CInt can turn it into the new ID_bm.
        Return CInt(TELVILIOConnect.Connect.ExecuteScalar("INSERT INTO dmBomon(Bo_mon, ID_khoa) VALUES (@Bo_mon, @ID_khoa); SELECT SCOPE_IDENTITY()", ToParams(obj)))
    End Function

    Public Function Update(ByVal obj As Bo_mon_model) As Boolean
        ' The result is True only when a row with that ID_bm was changed, so an unknown ID returns
        ' False instead of raising an error.
        Return TELVILIOConnect.Connect.Execute("UPDATE dmBomon SET Bo_mon = @Bo_mon, ID_khoa = @ID_khoa WHERE ID_bm = @ID_bm", ToParams(obj)) > 0
    End Function

    Public Function Delete(ByVal ID_bm As Integer) As Boolean
        ' As with Update, deleting an ID that does not exist returns False.
        Return TELVILIOConnect.Connect.Execute("DELETE FROM dmBomon WHERE ID_bm = @ID_bm", {New SqlClient.SqlParameter("@ID_bm", ID_bm)}) > 0
    End Function

End Class
