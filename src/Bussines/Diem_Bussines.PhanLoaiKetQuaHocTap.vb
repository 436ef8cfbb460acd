' Builds academic-result classification tables and loads score data by calling Diem_DataAccess,
' with each method creating its own instance. The two classification methods take a base table of
' terms or faculties, add one SL and one PT column for each classification ID, and fill them by
' filtering a second query. Both also need a classification list from the same data layer. Three
' public methods return the data layer's table unchanged, and one of them only rethrows errors.
' The private routine reads equivalent-score rows and adds to dsMonHoc and to this object's own
' collection of score entries, through Tim_idx, Me(i) and Me.Add.
Imports System.Data
Imports System.Data.SqlClient
Imports TELVILIO.Data.Core
Imports TELVILIO.Utilities
Imports TELVILIO.Data.Bussines
Imports TELVILIO.Objects.Business
Imports TELVILIO.Objects
Imports TELVILIO.Data
Imports TELVILIO.Data.DL
Namespace Bussines
Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Returns the per-term table with one SL and one PT column per classification. SL holds that
    ''' classification's count and PT its share of the row's So_SV: 30 of 120 students gives 0.25. A
    ''' classification with no matching row leaves both cells DBNull.
    ''' </summary>
    Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap(ByVal ID_he As Integer, ByVal Nam_hoc As String) As DataTable
        Dim obj As New DataAccess.Diem_DataAccess()
        Dim dt As DataTable = obj.HienThi_TELVILIOPhanLoaiKetQuaHocTap(ID_he, Nam_hoc)
        Dim dt_xep_loai As DataTable = obj.HienThi_TELVILIOXepLoaiHocTap()
        For i As Integer = 0 To dt_xep_loai.Rows.Count - 1
            ' Names come from ID_xep_loai, so ID 2 yields SL2 and PT2; a repeated ID would make
            ' Columns.Add throw on the second name.
            dt.Columns.Add("SL" & dt_xep_loai.Rows(i)("ID_xep_loai").ToString(), GetType(String))
            dt.Columns.Add("PT" & dt_xep_loai.Rows(i)("ID_xep_loai").ToString(), GetType(Double))
        Next
        For i = 0 To dt.Rows.Count - 1
            ' Counts are fetched once per term row, keyed by that row's Hoc_ky, then filtered
            ' locally for each classification.
            Dim dt_temp As DataTable = obj.HienThi_TELVILIOPhanLoaiKetQuaHocTap_KQHT_NEW(ID_he, Nam_hoc, dt.Rows(i)("Hoc_ky"))
            For j As Integer = 0 To dt_xep_loai.Rows.Count - 1
                dt_temp.DefaultView.RowFilter = "1=1"
                ' Only the first matching view row is read for each classification.
                dt_temp.DefaultView.RowFilter = "ID_xep_loai=" & dt_xep_loai.Rows(j)("ID_xep_loai")
                If (dt_temp.DefaultView.Count <> 0) Then
                    If (dt_temp.DefaultView.Count > 0) Then
                        dt.Rows(i)("SL" & dt_xep_loai.Rows(j)("ID_xep_loai").ToString()) = dt_temp.DefaultView(0)("So_sv")
                        ' The ratio is written only when the term total is positive, so a zero
                        ' total leaves PT DBNull while SL is still set. Rounding to 4 places gives
                        ' 1 of 3 as 0.3333.
                        If dt.Rows(i)("So_SV") > 0 Then
                            dt.Rows(i)("PT" & dt_xep_loai.Rows(j)("ID_xep_loai").ToString()) = Math.Round(dt_temp.DefaultView(0)("So_sv") / dt.Rows(i)("So_SV"), 4)
                        End If

                    End If
                End If

            Next
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Same shape as the per-term method, but rows are faculties for one term and year. Counts are
    ''' matched on both classification and ID_khoa, and the ratio uses So_sv_khoa.
    ''' </summary>
    Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_TheoKy(ByVal ID_he As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Dim obj As New DataAccess.Diem_DataAccess()
        Dim dt As DataTable = obj.HienThi_TELVILIOPhanLoaiKetQuaHocTap_TheoKhoa(ID_he, Hoc_ky, Nam_hoc)
        Dim dt_xep_loai As DataTable = obj.HienThi_TELVILIOXepLoaiHocTap()
        For i As Integer = 0 To dt_xep_loai.Rows.Count - 1
            dt.Columns.Add("SL" & dt_xep_loai.Rows(i)("ID_xep_loai").ToString(), GetType(String))
            dt.Columns.Add("PT" & dt_xep_loai.Rows(i)("ID_xep_loai").ToString(), GetType(Double))
        Next
        For i = 0 To dt.Rows.Count - 1
            ' The arguments do not depend on the current faculty row, so each iteration gets the
            ' same table and the filter below picks out the faculty.
            Dim dt_temp As DataTable = obj.HienThi_TELVILIOPhanLoaiKetQuaHocTap_TheoKy(ID_he, Hoc_ky, Nam_hoc)
            For j As Integer = 0 To dt_xep_loai.Rows.Count - 1
                dt_temp.DefaultView.RowFilter = "1=1"
                dt_temp.DefaultView.RowFilter = "ID_xep_loai=" & dt_xep_loai.Rows(j)("ID_xep_loai") & " AND ID_khoa=" & dt.Rows(i)("ID_khoa")
                If (dt_temp.DefaultView.Count <> 0) Then
                    If (dt_temp.DefaultView.Count > 0) Then
                        ' An empty or negative So_sv is stored as 0, so SL always holds a number
                        ' once a classification row exists.
                        If dt_temp.DefaultView(0)("So_sv").ToString() <> "" AndAlso dt_temp.DefaultView(0)("So_sv") >= 0 Then
                            dt.Rows(i)("SL" & dt_xep_loai.Rows(j)("ID_xep_loai").ToString()) = dt_temp.DefaultView(0)("So_sv")
                        Else
                            dt.Rows(i)("SL" & dt_xep_loai.Rows(j)("ID_xep_loai").ToString()) = 0
                        End If
                        ' PT divides the count just stored. When the faculty total is empty, zero
                        ' or negative, PT is stored as 0.
                        If dt.Rows(i)("So_sv_khoa").ToString() <> "" AndAlso dt.Rows(i)("So_sv_khoa") > 0 Then
                            ' The dividend is the SL value just written, so a count of 12 in a
                            ' faculty of 48 gives 0.25.
                            dt.Rows(i)("PT" & dt_xep_loai.Rows(j)("ID_xep_loai").ToString()) = Math.Round(dt.Rows(i)("SL" & dt_xep_loai.Rows(j)("ID_xep_loai").ToString()) / dt.Rows(i)("So_sv_khoa"), 4)
                        Else
                            dt.Rows(i)("PT" & dt_xep_loai.Rows(j)("ID_xep_loai").ToString()) = 0
                        End If

                    End If
                End If


            Next
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Passes the call to Diem_DataAccess; the catch only rethrows.
    ''' </summary>
    Public Function Mark_TongHopDiemKy_TinhDiem(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_phu As Boolean) As DataTable
        Try
            Dim obj As New DataAccess.Diem_DataAccess()
            Return obj.Mark_TongHopDiemKy_TinhDiem(ID_sv, Hoc_ky, Nam_hoc, Lan_thi, Ky_phu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' This and the next two methods return the data layer's table for one student unchanged.
    ''' </summary>
    Public Function HienThi_ChiTietBangDiemSinhVien_TheoKy(ByVal ID_sv As String) As DataTable
        Dim obj As New DataAccess.Diem_DataAccess()
        Return obj.HienThi_ChiTietBangDiemSinhVien_TheoKy(ID_sv)
    End Function
    Public Function HienThi_TongHopDiem_DayDu_Ky_SinhVien_TheoKy(ByVal ID_sv As String) As DataTable
        Dim obj As New DataAccess.Diem_DataAccess()
        Return obj.HienThi_TongHopDiem_DayDu_Ky_SinhVien_TheoKy(ID_sv)
    End Function
    Public Function HienThi_TongHopDiem_DayDu_Ky_SinhVien_TheoKy_He4(ByVal ID_sv As String) As DataTable
        Dim obj As New DataAccess.Diem_DataAccess()
        Return obj.HienThi_TongHopDiem_DayDu_Ky_SinhVien_TheoKy_He4(ID_sv)
    End Function

    ''' <summary>
    ''' A non-empty ID_sv selects the single-student query, and the class, term and year arguments
    ''' are then ignored. Otherwise the query runs by dsID_lop, Hoc_ky and Nam_hoc.
    ''' </summary>
    Private Sub HienThi_TELVILIODiem_TuongDuong(dsID_lop As String, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal ID_sv As String = "")

        Try
            Dim obj As New DataAccess.Diem_DataAccess()
            Dim i As Integer = -1
            Dim dt As DataTable
            If ID_sv <> "" Then
                dt = obj.HienThi_TELVILIODiem_TuongDuong(ID_sv)
            Else
                dt = obj.HienThi_TELVILIODiem_TuongDuong(dsID_lop, Hoc_ky, Nam_hoc)
            End If

            For k As Integer = 0 To dt.Rows.Count - 1
                Dim monhoc As New TELVILIO.Objects.TELVILIOChuongTrinhDaoTaoChiTiet
                Dim chuathem As Boolean = True
                ' A subject is added only if its ID_mon is not already in dsMonHoc, including
                ' subjects added earlier in this loop, so repeated rows for one subject give one
                ' entry.
                For j = 0 To dsMonHoc.Count - 1
                    If dt.Rows(k)("ID_mon").ToString() = dsMonHoc.TELVILIOChuongTrinhDaoTaoChiTiet(j).ID_mon.ToString() Then
                        chuathem = False
                    End If
                Next
                If chuathem = True Then
                    monhoc.ID_mon = dt.Rows(k)("ID_mon")
                    If dt.Rows(k)("ID_dt").ToString <> "" Then monhoc.ID_dt = dt.Rows(k)("ID_dt")
                    If dt.Rows(k)("STT_mon").ToString <> "" Then monhoc.STT_mon = dt.Rows(k)("STT_mon")
                    monhoc.Ky_hieu = dt.Rows(k)("Ky_hieu").ToString()
                    monhoc.Ten_mon = dt.Rows(k)("Ten_mon").ToString()
                    ' An empty cell becomes 0 or False; any other text is left to the property to
                    ' convert.
                    monhoc.He_so_diem = IIf(dt.Rows(k)("He_so_diem").ToString() = "", 0, dt.Rows(k)("He_so_diem").ToString())
                    monhoc.So_hoc_trinh = IIf(dt.Rows(k)("So_hoc_trinh").ToString() = "", 0, dt.Rows(k)("So_hoc_trinh").ToString())
                    monhoc.Kien_thuc = IIf(dt.Rows(k)("Kien_thuc").ToString() = "", 0, dt.Rows(k)("Kien_thuc").ToString())
                    monhoc.Mon_chuan_dau_ra = IIf(dt.Rows(k)("Mon_chuan_dau_ra").ToString() = "", False, dt.Rows(k)("Mon_chuan_dau_ra").ToString())
                    monhoc.Mon_tot_nghiep = IIf(dt.Rows(k)("Mon_tot_nghiep").ToString() = "", False, dt.Rows(k)("Mon_tot_nghiep").ToString())
                    ' Ky_thu takes the cell value when present and 0 when empty, so each added
                    ' subject gets a value.
                    If dt.Rows(k)("Ky_thu").ToString <> "" Then monhoc.Ky_thu = dt.Rows(k)("Ky_thu")
                    If dt.Rows(k)("Ky_thu").ToString = "" Then monhoc.Ky_thu = 0
                    monhoc.Nhom_tu_chon = IIf(dt.Rows(k)("Nhom_tu_chon").ToString() = "", 0, dt.Rows(k)("Nhom_tu_chon").ToString())
                    monhoc.Khong_tinh_TBCHT = IIf(dt.Rows(k)("Khong_tinh_TBCHT").ToString() = "", False, dt.Rows(k)("Khong_tinh_TBCHT").ToString())
                    monhoc.Tu_chon = IIf(dt.Rows(k)("Tu_chon").ToString() = "", False, dt.Rows(k)("Tu_chon").ToString())
                    dsMonHoc.Add(monhoc)
                End If

            Next
            If dt.Rows.Count > 0 Then
                ' Second pass over the same rows: each row becomes one exam attempt, attached to
                ' the score entry for its student and subject.
                For Each r As DataRow In dt.Rows
                    Dim dd As New TELVILIODiem()
                    Dim dtt As New TELVILIODiemThi()
                    ' Tim_idx is given the student and subject, and a non-negative result is used
                    ' as the position of an existing entry in this collection.
                    i = Tim_idx(r.Item("ID_sv").ToString(), r.Item("ID_mon"))
                    If i >= 0 Then
                        'Cập nhật đối tượng điểm đã thêm
                        dd = Me(i)
                        ' These casts expect non-null cells; a DBNull raises InvalidCastException,
                        ' which the catch rethrows.
                        dtt.Hoc_ky_thi = CType(r.Item("Hoc_ky_thi"), Integer)
                        dtt.Nam_hoc_thi = CType(r.Item("Nam_hoc_thi"), String)
                        dtt.Lan_thi = CType(r.Item("Lan_thi"), Integer)
                        dtt.Ky_dang_ky = CType(r.Item("ky_phu"), Integer)
                        ' If TBCMH is not numeric or is null, TryParse sets the value to 0 and no
                        ' error is raised. The same applies to Diem_so.
                        Double.TryParse(r.Item("TBCMH").ToString(), dtt.TBCMH)
                        dtt.Diem_chu = CType(r.Item("Diem_chu"), String)
                        Double.TryParse(r.Item("Diem_so").ToString(), dtt.Diem_so)
                        dd.dsDiemThi.Add(dtt)
                    Else
                        ' Nếu chưa có môn học
                        dd.ID_mon = CType(r.Item("ID_mon"), Integer)
                        dd.ID_dt = CType(r.Item("ID_dt"), Integer)
                        ' A new entry takes its term and year from the row's exam term, and a
                        ' fixed ID_dv of "P1".
                        dd.ID_dv = "P1"
                        dd.ID_sv = CType(r.Item("ID_sv"), String)
                        dd.Hoc_ky = CType(r.Item("Hoc_ky_thi"), Integer)
                        dd.Nam_hoc = CType(r.Item("Nam_hoc_thi"), String)
                        ' The entry is added before its first attempt is attached, so it is
                        ' already in the collection when later rows for the same student and
                        ' subject are looked up.
                        Me.Add(dd)
                        dtt.Hoc_ky_thi = CType(r.Item("Hoc_ky_thi"), Integer)
                        dtt.Nam_hoc_thi = CType(r.Item("Nam_hoc_thi"), String)
                        dtt.Lan_thi = CType(r.Item("Lan_thi"), Integer)
                        dtt.Ky_dang_ky = CType(r.Item("ky_phu"), Integer)
                        Double.TryParse(r.Item("TBCMH").ToString(), dtt.TBCMH)
                        dtt.Diem_chu = CType(r.Item("Diem_chu"), String)
                        Double.TryParse(r.Item("Diem_so").ToString(), dtt.Diem_so)
                        dd.dsDiemThi.Add(dtt)
                    End If

                Next
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
End Namespace
