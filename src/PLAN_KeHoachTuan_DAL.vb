''' <summary>
''' Weeks of PLAN_KeHoachTuan in date order: of one plan, of one school year, or from week Tu_tuan
''' of Tu_nam to week Den_tuan of Den_nam.
''' </summary>
Public Class PLAN_KeHoachTuan_DAL
    ''' <summary>
    ''' Each method appends its own WHERE and ORDER BY to this text, which is why it ends with a
    ''' space. The filters and the join refer to the table by the alias a.
    ''' </summary>
    Private Const SQL_SELECT As String = "SELECT a.ID_kh_tuan, a.ID_kh, a.Hoc_ky, a.Tuan_thu, a.Nam, a.Tu_ngay, a.Den_ngay FROM PLAN_KeHoachTuan a "

    Public Function SelectByKeHoach(ID_kh As Integer) As List(Of Objects.PLAN_KeHoachTuan)
        Dim Params(0) As SqlParameter
        Params(0) = New SqlParameter("@ID_kh", ID_kh)
        Return ToList(TELVILIOConnect.Connect.SelectTable(SQL_SELECT & "WHERE a.ID_kh = @ID_kh ORDER BY a.Tu_ngay", Params))
    End Function

    ''' <summary>
    ''' A week belongs to a school year through its plan: the PLAN_KeHoachNam row with the same
    ''' ID_kh and that Nam_hoc.
    ''' </summary>
    Public Function SelectByNamHoc(Nam_hoc As String) As List(Of Objects.PLAN_KeHoachTuan)
        Dim Params(0) As SqlParameter
        Params(0) = New SqlParameter("@Nam_hoc", Nam_hoc)
        Return ToList(TELVILIOConnect.Connect.SelectTable(SQL_SELECT & "JOIN PLAN_KeHoachNam b ON a.ID_kh = b.ID_kh WHERE b.Nam_hoc = @Nam_hoc ORDER BY a.Tu_ngay", Params))
    End Function

    Public Function SelectByTuan(Tu_nam As Integer, Den_nam As Integer, Tu_tuan As Integer, Den_tuan As Integer) As List(Of Objects.PLAN_KeHoachTuan)
        Dim Params(1) As SqlParameter
        ' Year and week are packed into one number so that a range can cross a year end. Year 30
        ' week 40 gives 3040 and year 31 week 5 gives 3105, so the range takes 3040 to 3052 and
        ' 3101 to 3105. This needs week numbers below 100.
        Params(0) = New SqlParameter("@Tu", Tu_nam * 100 + Tu_tuan)
        Params(1) = New SqlParameter("@Den", Den_nam * 100 + Den_tuan)
        Return ToList(TELVILIOConnect.Connect.SelectTable(SQL_SELECT & "WHERE a.Nam * 100 + a.Tuan_thu BETWEEN @Tu AND @Den ORDER BY a.Tu_ngay", Params))
    End Function

    ''' <summary>
    ''' Keeps the query's row order, so the list stays in Tu_ngay order.
    ''' </summary>
    Private Function ToList(dt As DataTable) As List(Of Objects.PLAN_KeHoachTuan)
        Dim list As New List(Of Objects.PLAN_KeHoachTuan)
        For Each dr As DataRow In dt.Rows
            Dim obj As New Objects.PLAN_KeHoachTuan
            obj.ID_kh_tuan = dr("ID_kh_tuan")
            obj.ID_kh = dr("ID_kh")
            obj.Hoc_ky = dr("Hoc_ky")
            obj.Tuan_thu = dr("Tuan_thu")
            obj.Nam = dr("Nam")
            obj.Tu_ngay = dr("Tu_ngay")
            obj.Den_ngay = dr("Den_ngay")
            list.Add(obj)
        Next
        Return list
    End Function
End Class
