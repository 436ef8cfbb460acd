Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIOConnect
Namespace DataAccess
    ''' <summary>Grade records, their component marks and exam sittings, and the grade catalogues.</summary>
    Public Class Diem_DataAccess
        ' One row per grade record x component mark x sitting, grouped by ID_diem.
        Private Const SQL_DIEM As String = "SELECT d.ID_diem, d.ID_dv, d.ID_sv, d.ID_mon, d.ID_dt, d.Hoc_ky, d.Nam_hoc, d.Tinh_tich_luy, d.Duyet, " &
            "tp.ID_diem_tp, tp.ID_thanh_phan, tp.Ty_le, tp.Nhom, tp.Ty_le_nhom, tp.Diem, tp.Ly_do, tp.Locked AS Locked_tp, tp.Hoc_ky AS Hoc_ky_TP, tp.Nam_hoc AS Nam_hoc_TP, tp.Ky_phu, " &
            "t.ID_diem_thi, t.Lan_thi, t.Diem_thi, t.TBCMH, t.Diem_chu, t.Diem_so, t.Ghi_chu, t.Locked, t.Hoc_ky AS Hoc_ky_thi, t.Nam_hoc AS Nam_hoc_thi, t.Ky_phu AS Ky_phu_thi " &
            "FROM MARK_Diem d JOIN STU_HoSoSinhVien s ON s.ID_sv = d.ID_sv " &
            "LEFT JOIN MARK_DiemThanhPhan tp ON tp.ID_diem = d.ID_diem LEFT JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem WHERE 1 = 1"

        ''' <summary>The grade rows of SQL_DIEM, each filter applied when given.</summary>
        Private Function DiemTheoDieuKien(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_sv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As DataTable
            ' Filters are appended only when given. Each value is added to the list together with
            ' its clause, so the SQL text and the bound parameters stay in step.
            Dim Params As New List(Of SqlParameter)
            ' SQL_DIEM ends in WHERE 1 = 1, so every filter below can start with AND whatever
            ' comes first.
            Dim sql As String = SQL_DIEM
            ' An empty unit means all units. A non-empty one is matched exactly.
            If ID_dv <> "" Then sql &= " AND d.ID_dv = @ID_dv" : Params.Add(P("@ID_dv", ID_dv))
            ' The class list and the student list use different DanhSach prefixes but share one
            ' parameter collection. An empty return from either drops that filter.
            Dim ds As String = DanhSach("lop", dsID_lop, Params)
            If ds <> "" Then sql &= " AND s.ID_lop IN (" & ds & ")"
            ds = DanhSach("sv", dsID_sv, Params)
            If ds <> "" Then sql &= " AND d.ID_sv IN (" & ds & ")"
            ' Hoc_ky, ID_mon and ID_dt of 0 or less, and an empty Nam_hoc, each mean no filter.
            ' Any positive value is matched exactly.
            If Hoc_ky > 0 Then sql &= " AND d.Hoc_ky = @Hoc_ky" : Params.Add(P("@Hoc_ky", Hoc_ky))
            If Nam_hoc <> "" Then sql &= " AND d.Nam_hoc = @Nam_hoc" : Params.Add(P("@Nam_hoc", Nam_hoc))
            If ID_mon > 0 Then sql &= " AND d.ID_mon = @ID_mon" : Params.Add(P("@ID_mon", ID_mon))
            If ID_dt > 0 Then sql &= " AND d.ID_dt = @ID_dt" : Params.Add(P("@ID_dt", ID_dt))
            ' The two LEFT JOINs multiply rows: a record with 2 component marks and 3 sittings
            ' gives 6 rows, and a record with neither gives 1. Ordering by ID_diem first keeps
            ' each record's rows together, followed by component and sitting order.
            Return Connect.SelectTable(sql & " ORDER BY d.ID_diem, tp.ID_diem_tp, t.ID_diem_thi", Params.ToArray)
        End Function
        ''' <summary>
        ''' Exposes DiemTheoDieuKien with every filter open to the caller.
        ''' </summary>
        Public Function TKB_TongHopDiemDanhSach(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_sv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As DataTable
            Return DiemTheoDieuKien(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, dsID_sv, ID_mon, ID_dt)
        End Function
        ''' <summary>
        ''' No class list and no programme: dsID_lop is passed empty and ID_dt as 0, so only unit,
        ''' term, year, student list and subject can narrow the rows.
        ''' </summary>
        Public Function HienThi_TELVILIODiem_TongHop_DanhSach_ToChuThi(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_sv As String, ByVal ID_mon As Integer) As DataTable
            Return DiemTheoDieuKien(ID_dv, "", Hoc_ky, Nam_hoc, dsID_sv, ID_mon, 0)
        End Function
        ''' <summary>
        ''' Programme-scoped form. No class or student list is applied, only unit, term, year,
        ''' subject and programme.
        ''' </summary>
        Public Function HienThi_Diem_TongHop_NganhHoc2(ByVal ID_dv As String, ByVal ID_dt As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer) As DataTable
            Return DiemTheoDieuKien(ID_dv, "", Hoc_ky, Nam_hoc, "", ID_mon, ID_dt)
        End Function

        ' Flat component marks of a subject in a term, one row per mark.
        Private Const SQL_DIEM_TP As String = "SELECT d.ID_mon, d.ID_sv, tp.Diem, tp.Ty_le, tp.Nhom, c.Ten_nhom, tp.Ty_le_nhom, d.Hoc_ky, d.Nam_hoc " &
            "FROM MARK_Diem d JOIN MARK_DiemThanhPhan tp ON tp.ID_diem = d.ID_diem JOIN MARK_ThanhPhanMon c ON c.ID_thanh_phan = tp.ID_thanh_phan " &
            "WHERE tp.Diem IS NOT NULL AND d.ID_dv = @ID_dv AND d.Hoc_ky = @Hoc_ky AND d.Nam_hoc = @Nam_hoc AND d.ID_mon = @ID_mon"
        ''' <summary>
        ''' Non-empty component marks of one subject in one term, for every student with a matching
        ''' record. All four filters are exact matches, so an empty ID_dv matches only records
        ''' stored with an empty unit. Rows come per student, in the order the marks were stored.
        ''' </summary>
        Public Function HienThi_TELVILIOKhongDuDKDuThiDiemTP_DanhSach(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer) As DataTable
            Return Connect.SelectTable(SQL_DIEM_TP & " ORDER BY d.ID_sv, tp.ID_diem_tp", {P("@ID_dv", ID_dv), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@ID_mon", ID_mon)})
        End Function
        ''' <summary>The component marks of the students registered in a credit class.</summary>
        Public Function HienThi_TELVILIODiem_TongHopTinChi_DanhSach(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal ID_lop_tc As Integer, ByVal ID_mon_tc As Integer) As DataTable
            ' Adds a registration test to SQL_DIEM_TP. The student must be registered in credit
            ' class @ID_lop_tc for the same subject as the mark's record, so students of other
            ' classes of the subject are left out.
            Return Connect.SelectTable(SQL_DIEM_TP & " AND d.ID_sv IN (SELECT r.ID_sv FROM PLAN_SinhVienDangKy_TC r WHERE r.ID_lop_tc = @ID_lop_tc AND r.ID_mon = d.ID_mon) ORDER BY d.ID_sv, tp.ID_diem_tp",
                                       {P("@ID_dv", ID_dv), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@ID_mon", ID_mon), P("@ID_lop_tc", ID_lop_tc)})
        End Function
        ''' <summary>
        ''' Looks up the candidate number and paper code of one sitting, matched by student,
        ''' subject, sitting number and the sitting's own term and year. The results come back
        ''' through the ByRef arguments.
        ''' </summary>
        Public Sub HienThi_SoBaoDanh_SoPhach(ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByRef So_bao_danh As String, ByRef So_phach As String)
            Dim dt As DataTable = Connect.SelectTable("SELECT t.So_bao_danh, t.So_phach FROM MARK_DiemThi t JOIN MARK_Diem d ON d.ID_diem = t.ID_diem " &
                "WHERE d.ID_sv = @ID_sv AND d.ID_mon = @ID_mon AND t.Lan_thi = @Lan_thi AND t.Hoc_ky = @Hoc_ky AND t.Nam_hoc = @Nam_hoc",
                {P("@ID_sv", ID_sv), P("@ID_mon", ID_mon), P("@Lan_thi", Lan_thi), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc)})
            ' Both outputs are reset first, so a caller's earlier values never survive a lookup
            ' that finds no sitting.
            So_bao_danh = ""
            So_phach = ""
            ' When several sittings match, only the first row returned is used. A NULL column
            ' reads as an empty string, because DBNull.ToString gives "".
            If dt.Rows.Count > 0 Then
                So_bao_danh = dt.Rows(0)("So_bao_danh").ToString
                So_phach = dt.Rows(0)("So_phach").ToString
            End If
        End Sub
        ''' <summary>
        ''' The component marks of one grade record, unordered, with only component, weight and
        ''' mark.
        ''' </summary>
        Public Function HienThi_TELVILIODiemTP(ByVal ID_diem As Integer) As DataTable
            Return Connect.SelectTable("SELECT ID_thanh_phan, Ty_le, Diem FROM MARK_DiemThanhPhan WHERE ID_diem = @ID_diem", {P("@ID_diem", ID_diem)})
        End Function

#Region "Conversion and ranking tables"
        ''' <summary>
        ''' Full conversion table, ordered from the highest Tu_diem down. Tich_luy and Diem_so here
        ''' are the columns the sitting queries in this class join on through Diem_chu.
        ''' </summary>
        Public Function HienThi_TELVILIODiemQuyDoi() As DataTable
            Return Connect.SelectTable("SELECT ID_xep_loai, Xep_loai, Diem_chu, Tu_diem, Den_diem, Tich_luy, Diem_so FROM MARK_DiemQuyDoi ORDER BY Tu_diem DESC")
        End Function
        ''' <summary>
        ''' All ranking scales share MARK_XepLoai and are told apart by Loai. ID_xep_loai and
        ''' Xep_loai are returned a second time as ID_xep_hang and Xep_hang, so one result carries
        ''' both pairs of column names. Bands come highest first.
        ''' </summary>
        Private Function XepLoai(ByVal Loai As String) As DataTable
            Return Connect.SelectTable("SELECT ID_xep_loai, Xep_loai, ID_xep_loai AS ID_xep_hang, Xep_loai AS Xep_hang, Tu_diem, Den_diem FROM MARK_XepLoai WHERE Loai = @Loai ORDER BY Tu_diem DESC", {P("@Loai", Loai)})
        End Function
        ''' <summary>
        ''' The wrappers below only fix the Loai key. A key that does not equal a stored Loai
        ''' exactly returns an empty table, not an error.
        ''' </summary>
        Public Function HienThi_TELVILIOXepLoaiHocTap() As DataTable
            Return XepLoai("XepLoaiHocTap")
        End Function
        Public Function HienThi_TELVILIOXepLoaiHocTap_thangdiem10() As DataTable
            Return XepLoai("XepLoaiHocTap_ThangDiem10")
        End Function
        Public Function HienThi_TELVILIOXepLoaiChungChi() As DataTable
            Return XepLoai("XepLoaiChungChi")
        End Function
        Public Function HienThi_TELVILIOXepHangHocLuc() As DataTable
            Return XepLoai("XepHangHocLuc")
        End Function
        Public Function HienThi_TELVILIOXepHangTotNghiep() As DataTable
            Return XepLoai("XepHangTotNghiep")
        End Function
        Public Function HienThi_TELVILIOXepHangTotNghiep_He10() As DataTable
            Return XepLoai("XepHangTotNghiep_He10")
        End Function
        ''' <summary>
        ''' Credit bands for the year of study, ordered by Tu_tin_chi ascending rather than
        ''' descending like the score scales.
        ''' </summary>
        Public Function HienThi_TELVILIOXepHangNamDaoTao() As DataTable
            Return Connect.SelectTable("SELECT ID_xep_hang, Tu_tin_chi, Den_tin_chi, Nam_thu FROM MARK_XepHangNamDaoTao ORDER BY Tu_tin_chi")
        End Function
        ''' <summary>
        ''' Symbol catalogue ordered by symbol.
        ''' </summary>
        Public Function HienThi_TELVILIODiemKyHieu_DanhSach() As DataTable
            Return Connect.SelectTable("SELECT Ky_hieu, Ten_ky_hieu FROM MARK_DiemKyHieu ORDER BY Ky_hieu")
        End Function
#End Region

#Region "Score and exam components"
        ''' <summary>
        ''' Master list of subject components in display order (STT), with their default weights and
        ''' group data.
        ''' </summary>
        Public Function HienThi_TELVILIOThanhPhanMon() As DataTable
            Return Connect.SelectTable("SELECT ID_thanh_phan, STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chon_mac_dinh, Chuyen_can, Nhom, Ten_nhom, Ty_le_nhom FROM MARK_ThanhPhanMon ORDER BY STT")
        End Function
        ''' <summary>The components of a subject (0 = all) in the classes of dsID_lop, in a term.</summary>
        Public Function HienThi_TELVILIOThanhPhanMon(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_lop As String, ByVal ID_mon As Integer, ByVal Ky_phu As Boolean) As DataTable
            ' All five values are bound up front because the WHERE names each one. For ID_dv,
            ' Hoc_ky, Nam_hoc and ID_mon, an empty string or 0 disables the test inside the SQL
            ' itself. Ky_phu has no such escape and always matches exactly.
            Dim Params As New List(Of SqlParameter) From {P("@ID_dv", ID_dv), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@ID_mon", ID_mon), P("@Ky_phu", Ky_phu)}
            Dim ds As String = DanhSach("lop", dsID_lop, Params)
            ' Unlike most list filters here, an empty class list adds AND 1 = 0, which returns no
            ' rows rather than every class.
            Return Connect.SelectTable("SELECT l.ID_thanh_phan, l.Ty_le, l.Nhom, c.Ten_nhom, l.Ty_le_nhom FROM MARK_ThanhPhanMon_Lop l JOIN MARK_ThanhPhanMon c ON c.ID_thanh_phan = l.ID_thanh_phan " &
                "WHERE (@ID_dv = '' OR l.ID_dv = @ID_dv) AND (@Hoc_ky = 0 OR l.Hoc_ky = @Hoc_ky) AND (@Nam_hoc = '' OR l.Nam_hoc = @Nam_hoc) AND (@ID_mon = 0 OR l.ID_mon = @ID_mon) AND l.Ky_phu = @Ky_phu" &
                If(ds = "", " AND 1 = 0", " AND l.ID_lop IN (" & ds & ")") & " ORDER BY l.ID", Params.ToArray)
        End Function
        Public Function HienThi_TELVILIOThanhPhanMon_TinChi_New(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon_tc As Integer, ByVal dsID_lop_tc As String) As DataTable
            ' Term, year and credit subject are compared exactly in the SQL below. Only the unit
            ' can be left empty to mean all.
            Dim Params As New List(Of SqlParameter) From {P("@ID_dv", ID_dv), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@ID_mon_tc", ID_mon_tc)}
            Dim ds As String = DanhSach("lop", dsID_lop_tc, Params)
            ' An empty credit-class list drops the class test, so every class of the credit
            ' subject is included, in contrast to HienThi_TELVILIOThanhPhanMon.
            Return Connect.SelectTable("SELECT l.ID_thanh_phan, l.Ty_le, l.Nhom, c.Ten_nhom, l.Ty_le_nhom FROM MARK_ThanhPhanMon_Lop l JOIN MARK_ThanhPhanMon c ON c.ID_thanh_phan = l.ID_thanh_phan " &
                "WHERE (@ID_dv = '' OR l.ID_dv = @ID_dv) AND l.Hoc_ky = @Hoc_ky AND l.Nam_hoc = @Nam_hoc AND l.ID_mon_tc = @ID_mon_tc" &
                If(ds = "", "", " AND l.ID_lop_tc IN (" & ds & ")") & " ORDER BY l.ID", Params.ToArray)
        End Function
        Public Function HienThi_TELVILIOThanhPhanMon_TinChi(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon_tc As Integer, ByVal ID_lop_tc As Integer) As DataTable
            ' Single-class form. The class ID becomes a one-item list, so ID_lop_tc 0 is passed as
            ' "0" rather than as an empty list.
            Return HienThi_TELVILIOThanhPhanMon_TinChi_New(ID_dv, Hoc_ky, Nam_hoc, ID_mon_tc, ID_lop_tc.ToString)
        End Function
        ''' <summary>The components a programme (second major) sets for a subject in a term.</summary>
        Public Function HienThi_ThanhPhanMon_NganhHoc2(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_dt As Integer, ByVal ID_mon As Integer) As DataTable
            ' Every filter is an exact match, including ID_dv. The rows are picked by programme
            ' (ID_dt) instead of by class.
            Return Connect.SelectTable("SELECT ID_thanh_phan, Ty_le, Nhom, Ty_le_nhom FROM MARK_ThanhPhanMon_Lop WHERE ID_dv = @ID_dv AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND ID_dt = @ID_dt AND ID_mon = @ID_mon ORDER BY ID",
                                       {P("@ID_dv", ID_dv), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@ID_dt", ID_dt), P("@ID_mon", ID_mon)})
        End Function
        Public Function HienThi_TELVILIOThanhPhanThi() As DataTable
            ' Master list of exam components, by STT.
            Return Connect.SelectTable("SELECT ID_thanh_phan_thi, STT, Ky_hieu, Ten_thanh_phan, Ty_le, Chon_mac_dinh, Chuyen_can, Nhom, Ten_nhom, Ty_le_nhom FROM MARK_ThanhPhanThi ORDER BY STT")
        End Function
        Public Function HienThi_TELVILIOThanhPhanThi_TheoCongThuc(ByVal ID_cong_thuc As Integer) As DataTable
            ' Only the exam components attached to formula ID_cong_thuc through
            ' MARK_CongThucThanhPhanThi, in STT order.
            Return Connect.SelectTable("SELECT c.ID_thanh_phan_thi, c.STT, c.Ky_hieu, c.Ten_thanh_phan, c.Ty_le, c.Chon_mac_dinh, c.Chuyen_can, c.Nhom, c.Ten_nhom, c.Ty_le_nhom " &
                "FROM MARK_ThanhPhanThi c JOIN MARK_CongThucThanhPhanThi f ON f.ID_thanh_phan_thi = c.ID_thanh_phan_thi WHERE f.ID_cong_thuc = @ID_cong_thuc ORDER BY c.STT", {P("@ID_cong_thuc", ID_cong_thuc)})
        End Function
        Public Function HienThi_TELVILIOThanhPhanThi(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_lop As String, ByVal ID_mon As Integer, ByVal Ky_dang_ky As Integer) As DataTable
            ' Same escape rules as the component version: empty or 0 disables unit, term, year,
            ' subject and registration term (Ky_dang_ky). The class list must still be non-empty.
            Dim Params As New List(Of SqlParameter) From {P("@ID_dv", ID_dv), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@ID_mon", ID_mon), P("@Ky_dang_ky", Ky_dang_ky)}
            Dim ds As String = DanhSach("lop", dsID_lop, Params)
            ' An empty class list adds AND 1 = 0, so no rows are returned.
            Return Connect.SelectTable("SELECT ID_thanh_phan_thi, Ty_le, Nhom, Ty_le_nhom FROM MARK_ThanhPhanThi_Lop " &
                "WHERE (@ID_dv = '' OR ID_dv = @ID_dv) AND (@Hoc_ky = 0 OR Hoc_ky = @Hoc_ky) AND (@Nam_hoc = '' OR Nam_hoc = @Nam_hoc) AND (@ID_mon = 0 OR ID_mon = @ID_mon) AND (@Ky_dang_ky = 0 OR Ky_dang_ky = @Ky_dang_ky)" &
                If(ds = "", " AND 1 = 0", " AND ID_lop IN (" & ds & ")") & " ORDER BY ID", Params.ToArray)
        End Function
        Public Function HienThi_TELVILIOThanhPhanThi_TinChi_New(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon_tc As Integer, ByVal dsID_lop_tc As String, ByVal Ky_dang_ky As Integer) As DataTable
            ' Term, year and credit subject must match exactly. Unit and Ky_dang_ky can be
            ' disabled with an empty string or 0.
            Dim Params As New List(Of SqlParameter) From {P("@ID_dv", ID_dv), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@ID_mon_tc", ID_mon_tc), P("@Ky_dang_ky", Ky_dang_ky)}
            Dim ds As String = DanhSach("lop", dsID_lop_tc, Params)
            ' An empty credit-class list keeps every class of the credit subject.
            Return Connect.SelectTable("SELECT ID_thanh_phan_thi, Ty_le, Nhom, Ty_le_nhom FROM MARK_ThanhPhanThi_Lop " &
                "WHERE (@ID_dv = '' OR ID_dv = @ID_dv) AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND ID_mon_tc = @ID_mon_tc AND (@Ky_dang_ky = 0 OR Ky_dang_ky = @Ky_dang_ky)" &
                If(ds = "", "", " AND ID_lop_tc IN (" & ds & ")") & " ORDER BY ID", Params.ToArray)
        End Function
#End Region

#Region "Equivalent subjects"
        ' The sittings a student has in the subject a programme subject may be replaced by (Id_mon_td),
        ' listed under the programme subject.
        Private Const SQL_TUONG_DUONG As String = "SELECT c.ID_mon, c.ID_dt, c.STT_mon, m.Ky_hieu, m.Ten_mon, c.He_so_diem, c.So_hoc_trinh, c.Kien_thuc, c.Mon_chuan_dau_ra, c.Mon_tot_nghiep, c.Ky_thu, c.Nhom_tu_chon, c.Khong_tinh_TBCHT, c.Tu_chon, " &
            "s.ID_sv, t.Hoc_ky AS Hoc_ky_thi, t.Nam_hoc AS Nam_hoc_thi, t.Lan_thi, CONVERT(INT, t.Ky_phu) AS ky_phu, COALESCE(t.TBCMH, -1) AS TBCMH, COALESCE(t.Diem_chu, '') AS Diem_chu, COALESCE(t.Diem_so, -1) AS Diem_so " &
            "FROM STU_HoSoSinhVien s JOIN PLAN_ChuongTrinhDaoTaoChiTiet c ON c.ID_dt = s.ID_dt AND c.Id_mon_td > 0 JOIN dmMonHoc m ON m.ID_mon = c.ID_mon " &
            "JOIN MARK_Diem d ON d.ID_sv = s.ID_sv AND d.ID_mon = c.Id_mon_td JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem WHERE "
        ''' <summary>
        ''' One student's sittings in replacement subjects. Each row carries the replaced programme
        ''' subject's data, so a sitting in Id_mon_td appears under c.ID_mon. A missing average or
        ''' 4-point score shows as -1, and a missing letter shows as an empty string.
        ''' </summary>
        Public Function HienThi_TELVILIODiem_TuongDuong(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTable(SQL_TUONG_DUONG & "s.ID_sv = @ID_sv ORDER BY s.ID_sv, c.ID_mon", {P("@ID_sv", ID_sv)})
        End Function
        ''' <summary>
        ''' Overload for classes in a term. Hoc_ky 0 and an empty Nam_hoc keep every term and year
        ''' of the sitting, and an empty class list keeps every class.
        ''' </summary>
        Public Function HienThi_TELVILIODiem_TuongDuong(ByVal dsID_lop As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Dim Params As New List(Of SqlParameter) From {P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc)}
            Dim ds As String = DanhSach("lop", dsID_lop, Params)
            ' Term and year are tested on the sitting (t), not on the grade record, so a retake is
            ' found by the term it was sat in.
            Return Connect.SelectTable(SQL_TUONG_DUONG & "(@Hoc_ky = 0 OR t.Hoc_ky = @Hoc_ky) AND (@Nam_hoc = '' OR t.Nam_hoc = @Nam_hoc)" &
                If(ds = "", "", " AND s.ID_lop IN (" & ds & ")") & " ORDER BY s.ID_sv, c.ID_mon", Params.ToArray)
        End Function
#End Region

#Region "Grade records, component marks, sittings, locks"
        ''' <summary>
        ''' Runs a single-value query and converts the result with CInt. It is used with COUNT(*)
        ''' statements, which always return a number even when no row matches.
        ''' </summary>
        Private Shared Function Dem(ByVal sql As String, ByVal ParamArray Params() As SqlParameter) As Integer
            Return CInt(Connect.ExecuteScalar(sql, Params))
        End Function
        Private Shared Function ThemMoi(ByVal sql As String, ByVal ParamArray Params() As SqlParameter) As Integer
            ' Appends SELECT SCOPE_IDENTITY() in the same batch, so the value read is the identity
            ' made by this INSERT in its own scope. The value is converted to INT in SQL before
            ' CInt receives it.
            Return CInt(Connect.ExecuteScalar(sql & "; SELECT CONVERT(INT, SCOPE_IDENTITY())", Params))
        End Function
        Public Function CheckExist_svDiem(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer) As Integer
            ' Counts records matching unit, student, subject and programme exactly. A result above
            ' 0 means a record with that key already exists.
            Return Dem("SELECT COUNT(*) FROM MARK_Diem WHERE ID_dv = @ID_dv AND ID_sv = @ID_sv AND ID_mon = @ID_mon AND ID_dt = @ID_dt", P("@ID_dv", ID_dv), P("@ID_sv", ID_sv), P("@ID_mon", ID_mon), P("@ID_dt", ID_dt))
        End Function
        ''' <summary>Stores a grade record; gives back its new ID_diem.</summary>
        Public Function ThemMoi_TELVILIODiem(ByVal obj As TELVILIODiem) As Integer
            ' Returns the new ID_diem. This is the value ThemMoi_TELVILIODiemThi and
            ' ThemMoi_TELVILIODiemThanhPhan take as their parent record.
            Return ThemMoi("INSERT INTO MARK_Diem (ID_dv, ID_sv, ID_mon, ID_dt, Hoc_ky, Nam_hoc, Tinh_tich_luy, Duyet) VALUES (@ID_dv, @ID_sv, @ID_mon, @ID_dt, @Hoc_ky, @Nam_hoc, @Tinh_tich_luy, @Duyet)",
                           P("@ID_dv", obj.ID_dv), P("@ID_sv", obj.ID_sv), P("@ID_mon", obj.ID_mon), P("@ID_dt", obj.ID_dt), P("@Hoc_ky", obj.Hoc_ky), P("@Nam_hoc", obj.Nam_hoc), P("@Tinh_tich_luy", obj.Tinh_tich_luy), P("@Duyet", obj.Duyet))
        End Function
        Public Function CapNhat_TELVILIODiem(ByVal obj As TELVILIODiem, ByVal ID_diem As Integer) As Integer
            ' Overwrites every column of the record from obj, including its keys. Whatever obj
            ' holds, set or not, is written.
            Return Connect.Execute("UPDATE MARK_Diem SET ID_dv = @ID_dv, ID_sv = @ID_sv, ID_mon = @ID_mon, ID_dt = @ID_dt, Hoc_ky = @Hoc_ky, Nam_hoc = @Nam_hoc, Tinh_tich_luy = @Tinh_tich_luy, Duyet = @Duyet WHERE ID_diem = @ID_diem",
                           {P("@ID_dv", obj.ID_dv), P("@ID_sv", obj.ID_sv), P("@ID_mon", obj.ID_mon), P("@ID_dt", obj.ID_dt), P("@Hoc_ky", obj.Hoc_ky), P("@Nam_hoc", obj.Nam_hoc), P("@Tinh_tich_luy", obj.Tinh_tich_luy), P("@Duyet", obj.Duyet), P("@ID_diem", ID_diem)})
        End Function
        ''' <summary>Deletes a grade record with its component marks and sittings.</summary>
        Public Function Xoa_TELVILIODiem(ByVal ID_diem As Integer) As Integer
            ' The record's component marks and sittings are deleted first and the record last.
            ' These are three separate calls.
            Connect.Execute("DELETE FROM MARK_DiemThanhPhan WHERE ID_diem = @ID_diem", {P("@ID_diem", ID_diem)})
            Connect.Execute("DELETE FROM MARK_DiemThi WHERE ID_diem = @ID_diem", {P("@ID_diem", ID_diem)})
            ' The value returned is that of the record delete alone, not of the two child deletes.
            Return Connect.Execute("DELETE FROM MARK_Diem WHERE ID_diem = @ID_diem", {P("@ID_diem", ID_diem)})
        End Function
        ''' <summary>The 4-point score that the conversion table gives the sitting's letter; NULL for a letter it does not hold.</summary>
        Private Const DIEM_SO_CUA_CHU As String = "(SELECT TOP 1 Diem_so FROM MARK_DiemQuyDoi WHERE Diem_chu = @Diem_chu ORDER BY Tu_diem DESC)"
        Private Shared Function ThamSoThi(ByVal ID_diem As Integer, ByVal obj As TELVILIODiemThi) As SqlParameter()
            Return {P("@ID_diem", ID_diem), P("@Lan_thi", obj.Lan_thi), P("@Hoc_ky", obj.Hoc_ky_thi), P("@Nam_hoc", obj.Nam_hoc_thi), P("@Ky_phu", obj.Ky_phu),
                    P("@Diem_thi", If(obj.Diem_thi < 0, Nothing, CObj(obj.Diem_thi))), P("@TBCMH", If(obj.TBCMH < 0, Nothing, CObj(obj.TBCMH))), P("@Diem_chu", obj.Diem_chu),
                    P("@Ghi_chu", obj.Ghi_chu), P("@Locked", obj.Locked), P("@So_bao_danh", obj.So_bao_danh), P("@So_phach", obj.So_phach)}
        End Function
        ''' <summary>Stores a sitting of a grade record (scores of -1 as none); gives back its new id.</summary>
        Public Function ThemMoi_TELVILIODiemThi(ByVal ID_diem As Integer, ByVal obj As TELVILIODiemThi) As Integer
            ' Diem_so is not taken from obj. The INSERT fills it from the conversion table by
            ' @Diem_chu, so a letter the table lacks stores NULL.
            Return ThemMoi("INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky, Nam_hoc, Ky_phu, Diem_thi, TBCMH, Diem_chu, Diem_so, Ghi_chu, Locked, So_bao_danh, So_phach) " &
                           "VALUES (@ID_diem, @Lan_thi, @Hoc_ky, @Nam_hoc, @Ky_phu, @Diem_thi, @TBCMH, @Diem_chu, " & DIEM_SO_CUA_CHU & ", @Ghi_chu, @Locked, @So_bao_danh, @So_phach)", ThamSoThi(ID_diem, obj))
        End Function
        ''' <summary>Rewrites the scores of sitting Lan_thi in the sitting's term; a locked sitting stays as it is.</summary>
        Public Function CapNhat_TELVILIODiemThi(ByVal obj As TELVILIODiemThi, ByVal ID_diem As Integer, ByVal Lan_thi As Integer) As Integer
            ' Starts from the shared parameter set, then replaces slot 1 (@Lan_thi) with the
            ' argument. The sitting to change is therefore chosen by Lan_thi, not obj.Lan_thi, and
            ' reordering ThamSoThi would bind the wrong value.
            Dim Params() As SqlParameter = ThamSoThi(ID_diem, obj)
            Params(1).Value = Lan_thi
            ' Rewrites only scores, letter and note, and recomputes Diem_so from the letter. The
            ' row must also match obj's term, year and Ky_phu, and Locked = 0 makes a locked
            ' sitting match no row.
            Return Connect.Execute("UPDATE MARK_DiemThi SET Diem_thi = @Diem_thi, TBCMH = @TBCMH, Diem_chu = @Diem_chu, Diem_so = " & DIEM_SO_CUA_CHU & ", Ghi_chu = @Ghi_chu " &
                                   "WHERE ID_diem = @ID_diem AND Lan_thi = @Lan_thi AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND Ky_phu = @Ky_phu AND Locked = 0", Params)
        End Function
        Public Function CapNhat_TELVILIODiemThiLock(ByVal ID_diem As Integer, ByVal Locked As Integer, ByVal Lan_thi As Integer) As Integer
            ' Sets the lock on sitting Lan_thi of the record in every term, unlike the _ChuanHoa
            ' form, which also matches the sitting's term and year.
            Return Connect.Execute("UPDATE MARK_DiemThi SET Locked = @Locked WHERE ID_diem = @ID_diem AND Lan_thi = @Lan_thi", {P("@Locked", Locked), P("@ID_diem", ID_diem), P("@Lan_thi", Lan_thi)})
        End Function
        Public Function CapNhat_TELVILIODiemThiLock_ChuanHoa(ByVal ID_diem As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Locked As Integer, ByVal Lan_thi As Integer) As Integer
            ' Term-limited lock. Only sittings whose own Hoc_ky and Nam_hoc equal the arguments
            ' change.
            Return Connect.Execute("UPDATE MARK_DiemThi SET Locked = @Locked WHERE ID_diem = @ID_diem AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND Lan_thi = @Lan_thi",
                                   {P("@Locked", Locked), P("@ID_diem", ID_diem), P("@Hoc_ky", Hoc_ky_thi), P("@Nam_hoc", Nam_hoc_thi), P("@Lan_thi", Lan_thi)})
        End Function
        ''' <summary>Locks or unlocks sitting Lan_thi of every grade record of a student in a subject.</summary>
        Public Function Lock_UnLock_Diem(ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Lan_thi As Integer, ByVal Locked As Integer) As Integer
            ' Reaches sittings numbered Lan_thi across all of the student's records in the
            ' subject, whatever their unit, programme or term.
            Return Connect.Execute("UPDATE MARK_DiemThi SET Locked = @Locked WHERE Lan_thi = @Lan_thi AND ID_diem IN (SELECT ID_diem FROM MARK_Diem WHERE ID_sv = @ID_sv AND ID_mon = @ID_mon)",
                                   {P("@Locked", Locked), P("@Lan_thi", Lan_thi), P("@ID_sv", ID_sv), P("@ID_mon", ID_mon)})
        End Function
        Public Function Xoa_TELVILIODiemThi(ByVal ID_diem As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Lan_thi As Integer, ByVal Ky_phu As Boolean) As Integer
            ' Deletes one sitting, identified by record, term, year, number and Ky_phu. Locked is
            ' not part of the match, so a locked sitting is removed too.
            Return Connect.Execute("DELETE FROM MARK_DiemThi WHERE ID_diem = @ID_diem AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND Lan_thi = @Lan_thi AND Ky_phu = @Ky_phu",
                                   {P("@ID_diem", ID_diem), P("@Hoc_ky", Hoc_ky_thi), P("@Nam_hoc", Nam_hoc_thi), P("@Lan_thi", Lan_thi), P("@Ky_phu", Ky_phu)})
        End Function
        Public Function CheckExist_DiemThi(ByVal ID_diem As Integer, ByVal Lan_thi As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Ky_phu As Boolean) As Integer
            ' Counts sittings with the same key the update and delete use. A count of 0 means
            ' CapNhat_TELVILIODiemThi would find no row to change.
            Return Dem("SELECT COUNT(*) FROM MARK_DiemThi WHERE ID_diem = @ID_diem AND Lan_thi = @Lan_thi AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND Ky_phu = @Ky_phu",
                       P("@ID_diem", ID_diem), P("@Lan_thi", Lan_thi), P("@Hoc_ky", Hoc_ky_thi), P("@Nam_hoc", Nam_hoc_thi), P("@Ky_phu", Ky_phu))
        End Function
        Public Function CheckExist_DiemThi_ImportDulieu(ByVal ID_diem As Integer, ByVal Lan_thi As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal Ky_phu As Boolean) As Integer
            ' Same check under the import name.
            Return CheckExist_DiemThi(ID_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_thi, Ky_phu)
        End Function
        Public Function CheckExist_DiemThanhPhan(ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Boolean) As Integer
            ' Counts component marks by record, component, the mark's own term and year, and
            ' Ky_phu. This is the key the component update and delete match on.
            Return Dem("SELECT COUNT(*) FROM MARK_DiemThanhPhan WHERE ID_diem = @ID_diem AND ID_thanh_phan = @ID_thanh_phan AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND Ky_phu = @Ky_phu",
                       P("@ID_diem", ID_diem), P("@ID_thanh_phan", ID_thanh_phan), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@Ky_phu", Ky_phu))
        End Function
        Public Function CheckExist_DiemThanhPhan_ImportDulieu(ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Boolean) As Integer
            ' Same check under the import name.
            Return CheckExist_DiemThanhPhan(ID_diem, ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_phu)
        End Function
        Public Function ThemMoi_TELVILIODiemThanhPhan(ByVal ID_diem As Integer, ByVal obj As TELVILIODiemThanhPhan) As Integer
            ' Returns the new ID_diem_tp. The term and year stored come from obj.Hoc_ky_TP and
            ' obj.Nam_hoc_TP and are kept on the mark itself, apart from the record's term.
            Return ThemMoi("INSERT INTO MARK_DiemThanhPhan (ID_diem, ID_thanh_phan, Ty_le, Nhom, Ty_le_nhom, Diem, Ly_do, Locked, Hoc_ky, Nam_hoc, Ky_phu) " &
                           "VALUES (@ID_diem, @ID_thanh_phan, @Ty_le, @Nhom, @Ty_le_nhom, @Diem, @Ly_do, @Locked, @Hoc_ky, @Nam_hoc, @Ky_phu)",
                           P("@ID_diem", ID_diem), P("@ID_thanh_phan", obj.ID_thanh_phan), P("@Ty_le", obj.Ty_le), P("@Nhom", obj.Nhom), P("@Ty_le_nhom", obj.Ty_le_nhom), P("@Diem", obj.Diem),
                           P("@Ly_do", obj.Ly_do), P("@Locked", obj.Locked), P("@Hoc_ky", obj.Hoc_ky_TP), P("@Nam_hoc", obj.Nam_hoc_TP), P("@Ky_phu", obj.Ky_phu))
        End Function
        ''' <summary>Rewrites a component mark in the mark's term; a locked mark stays as it is.</summary>
        Public Function CapNhat_TELVILIODiemThanhPhan(ByVal obj As TELVILIODiemThanhPhan, ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer) As Integer
            ' Locked = 0 leaves locked marks unchanged. Only value, weights, group and reason are
            ' rewritten; the key columns and Locked stay as stored.
            Return Connect.Execute("UPDATE MARK_DiemThanhPhan SET Diem = @Diem, Ty_le = @Ty_le, Nhom = @Nhom, Ty_le_nhom = @Ty_le_nhom, Ly_do = @Ly_do " &
                                   "WHERE ID_diem = @ID_diem AND ID_thanh_phan = @ID_thanh_phan AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND Ky_phu = @Ky_phu AND Locked = 0",
                                   {P("@Diem", obj.Diem), P("@Ty_le", obj.Ty_le), P("@Nhom", obj.Nhom), P("@Ty_le_nhom", obj.Ty_le_nhom), P("@Ly_do", obj.Ly_do), P("@ID_diem", ID_diem),
                                    P("@ID_thanh_phan", ID_thanh_phan), P("@Hoc_ky", obj.Hoc_ky_TP), P("@Nam_hoc", obj.Nam_hoc_TP), P("@Ky_phu", obj.Ky_phu)})
        End Function
        Public Function CapNhat_TELVILIODiemThanhPhanLock(ByVal ID_diem As Integer, ByVal Locked As Integer) As Integer
            ' Sets the lock on every component mark of the record, in all terms.
            Return Connect.Execute("UPDATE MARK_DiemThanhPhan SET Locked = @Locked WHERE ID_diem = @ID_diem", {P("@Locked", Locked), P("@ID_diem", ID_diem)})
        End Function
        Public Function CapNhat_TELVILIODiemThanhPhanLock_TP(ByVal ID_diem As Integer, ByVal Hoc_ky_tp As Integer, ByVal Nam_hoc_tp As String, ByVal Locked As Integer) As Integer
            ' Term-limited variant: only marks whose own term and year match the arguments change.
            Return Connect.Execute("UPDATE MARK_DiemThanhPhan SET Locked = @Locked WHERE ID_diem = @ID_diem AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc",
                                   {P("@Locked", Locked), P("@ID_diem", ID_diem), P("@Hoc_ky", Hoc_ky_tp), P("@Nam_hoc", Nam_hoc_tp)})
        End Function
        Public Function Xoa_TELVILIODiemThanhPhan(ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer, ByVal Hoc_ky_TP As Integer, ByVal Nam_hoc_TP As String, ByVal Ky_phu As Boolean) As Integer
            ' Locked is not part of the match, so a locked mark is deleted too.
            Return Connect.Execute("DELETE FROM MARK_DiemThanhPhan WHERE ID_diem = @ID_diem AND ID_thanh_phan = @ID_thanh_phan AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND Ky_phu = @Ky_phu",
                                   {P("@ID_diem", ID_diem), P("@ID_thanh_phan", ID_thanh_phan), P("@Hoc_ky", Hoc_ky_TP), P("@Nam_hoc", Nam_hoc_TP), P("@Ky_phu", Ky_phu)})
        End Function
        ''' <summary>Whether a student is registered in a credit class of a subject in a term.</summary>
        Public Function KiemTraTonTai_DangKyLopTinChi_TheoMon_Ky(ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_thi As String, ByVal ID_mon As Integer, ByVal ID_sv As String, ByVal Ky_phu As Boolean) As Boolean
            ' Turns the count into a Boolean: any matching registration in the term gives True.
            Return Dem("SELECT COUNT(*) FROM PLAN_SinhVienDangKy_TC WHERE Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND ID_mon = @ID_mon AND ID_sv = @ID_sv AND Ky_phu = @Ky_phu",
                       P("@Hoc_ky", Hoc_ky_thi), P("@Nam_hoc", Nam_hoc_thi), P("@ID_mon", ID_mon), P("@ID_sv", ID_sv), P("@Ky_phu", Ky_phu)) > 0
        End Function
#End Region

#Region "Term and year summaries"
        Public Function CheckExist_Mark_DiemKy(ByVal Ky_phu As Integer, ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
            ' Matched by student, term, year and Ky_phu, which is bound as an Integer here, unlike
            ' the Boolean used in the sitting queries.
            Return Dem("SELECT COUNT(*) FROM MARK_TongHopDiemKy WHERE Ky_phu = @Ky_phu AND ID_sv = @ID_sv AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc", P("@Ky_phu", Ky_phu), P("@ID_sv", ID_sv), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc))
        End Function
        Public Function ThemMoi_TongHopDiemKy(ByVal Ky_phu As Integer, ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_KY1 As Double, ByVal TBCHT_KY_Max As Double) As Integer
            ' Inserts without checking for an existing row. CheckExist_Mark_DiemKy reports whether
            ' the key is already stored.
            Return Connect.Execute("INSERT INTO MARK_TongHopDiemKy (Ky_phu, ID_sv, Hoc_ky, Nam_hoc, ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max) VALUES (@Ky_phu, @ID_sv, @Hoc_ky, @Nam_hoc, @ID_xep_loai, @TBCHT_KY1, @TBCHT_KY_Max)",
                                   {P("@Ky_phu", Ky_phu), P("@ID_sv", ID_sv), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@ID_xep_loai", ID_xep_loai), P("@TBCHT_KY1", TBCHT_KY1), P("@TBCHT_KY_Max", TBCHT_KY_Max)})
        End Function
        ''' <summary>A first-sitting average (TBCHT_KY1) of 0 leaves the stored one.</summary>
        Public Function CapNhat_TongHopDiemKy(ByVal Ky_phu As Integer, ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_KY1 As Double, ByVal TBCHT_KY_Max As Double) As Integer
            ' A TBCHT_KY1 of 0 keeps the stored first-sitting average, while ID_xep_loai and
            ' TBCHT_KY_Max are always overwritten. Example: stored 6.8, then a call with 0 and a
            ' maximum of 7.2 leaves 6.8 and stores 7.2.
            Return Connect.Execute("UPDATE MARK_TongHopDiemKy SET ID_xep_loai = @ID_xep_loai, TBCHT_KY1 = CASE WHEN @TBCHT_KY1 = 0 THEN TBCHT_KY1 ELSE @TBCHT_KY1 END, TBCHT_KY_Max = @TBCHT_KY_Max WHERE Ky_phu = @Ky_phu AND ID_sv = @ID_sv AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc",
                                   {P("@Ky_phu", Ky_phu), P("@ID_sv", ID_sv), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@ID_xep_loai", ID_xep_loai), P("@TBCHT_KY1", TBCHT_KY1), P("@TBCHT_KY_Max", TBCHT_KY_Max)})
        End Function
        Public Function CheckExist_Mark_DiemNam(ByVal ID_sv As String, ByVal Nam_hoc As String) As DataTable
            ' Returns the stored row rather than a count, so a caller can read the existing
            ' averages and ranking as well as test for existence.
            Return Connect.SelectTable("SELECT ID, ID_sv, Nam_hoc, ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max FROM MARK_TongHopDiemNam WHERE ID_sv = @ID_sv AND Nam_hoc = @Nam_hoc", {P("@ID_sv", ID_sv), P("@Nam_hoc", Nam_hoc)})
        End Function
        Public Function ThemMoi_TongHopDiemNam(ByVal ID_sv As String, ByVal Nam_hoc As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_KY1 As Double, ByVal TBCHT_KY_Max As Double) As Integer
            Return Connect.Execute("INSERT INTO MARK_TongHopDiemNam (ID_sv, Nam_hoc, ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max) VALUES (@ID_sv, @Nam_hoc, @ID_xep_loai, @TBCHT_KY1, @TBCHT_KY_Max)",
                                   {P("@ID_sv", ID_sv), P("@Nam_hoc", Nam_hoc), P("@ID_xep_loai", ID_xep_loai), P("@TBCHT_KY1", TBCHT_KY1), P("@TBCHT_KY_Max", TBCHT_KY_Max)})
        End Function
        ''' <summary>A first-sitting average (TBCHT_KY1) of 0 leaves the stored one.</summary>
        Public Function CapNhat_TongHopDiemNam(ByVal ID_sv As String, ByVal Nam_hoc As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_KY1 As Double, ByVal TBCHT_KY_Max As Double) As Integer
            ' Year form of the term update, matched only by student and year, with the same rule
            ' that 0 keeps the stored TBCHT_KY1.
            Return Connect.Execute("UPDATE MARK_TongHopDiemNam SET ID_xep_loai = @ID_xep_loai, TBCHT_KY1 = CASE WHEN @TBCHT_KY1 = 0 THEN TBCHT_KY1 ELSE @TBCHT_KY1 END, TBCHT_KY_Max = @TBCHT_KY_Max WHERE ID_sv = @ID_sv AND Nam_hoc = @Nam_hoc",
                                   {P("@ID_sv", ID_sv), P("@Nam_hoc", Nam_hoc), P("@ID_xep_loai", ID_xep_loai), P("@TBCHT_KY1", TBCHT_KY1), P("@TBCHT_KY_Max", TBCHT_KY_Max)})
        End Function
        Public Function Mark_TongHopDiemKy_TinhDiem(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal Ky_phu As Boolean) As DataTable
            ' Takes, per grade record, the highest Diem_so and the highest TBCHT10 basis (TBCMH)
            ' among the term's sittings up to Lan_thi, each independently. It then weights them by
            ' the credits of programme subjects counted in TBCHT. Example: 3 credits at 3.0 and 2
            ' credits at 4.0 give (9 + 8) / 5 = 3.4. Sittings without Diem_so are skipped, and
            ' with none left there is no row.
            Return Connect.SelectTable("SELECT d.ID_sv, SUM(c.So_hoc_trinh) AS So_tin_chi, SUM(x.Diem_so * c.So_hoc_trinh) / SUM(c.So_hoc_trinh) AS TBCHT, SUM(x.TBCMH * c.So_hoc_trinh) / SUM(c.So_hoc_trinh) AS TBCHT10 " &
                "FROM (SELECT ID_diem, MAX(Diem_so) AS Diem_so, MAX(TBCMH) AS TBCMH FROM MARK_DiemThi WHERE Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND Ky_phu = @Ky_phu AND Lan_thi <= @Lan_thi AND Diem_so IS NOT NULL GROUP BY ID_diem) x " &
                "JOIN MARK_Diem d ON d.ID_diem = x.ID_diem JOIN PLAN_ChuongTrinhDaoTaoChiTiet c ON c.ID_dt = d.ID_dt AND c.ID_mon = d.ID_mon AND c.Khong_tinh_TBCHT = 0 WHERE d.ID_sv = @ID_sv GROUP BY d.ID_sv",
                {P("@ID_sv", ID_sv), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@Lan_thi", Lan_thi), P("@Ky_phu", Ky_phu)})
        End Function
        Public Function ThemMoi_TongHopDiemToanKhoa(ByVal ID_sv As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_TL As Double) As Integer
            ' Appends a whole-course summary for the student with its ranking and accumulated
            ' average.
            Return Connect.Execute("INSERT INTO MARK_TongHopDiemToanKhoa (ID_sv, ID_xep_loai, TBCHT_TL) VALUES (@ID_sv, @ID_xep_loai, @TBCHT_TL)", {P("@ID_sv", ID_sv), P("@ID_xep_loai", ID_xep_loai), P("@TBCHT_TL", TBCHT_TL)})
        End Function
#End Region

#Region "Distributions of results and transcripts"
        ' Saved term summaries of the students of a training system (ID_he) in a year.
        Private Const KQHT As String = "k.ID_xep_loai, COUNT(*) AS So_sv"
        Private Function PhanLoai(ByVal Cot As String, ByVal DieuKien As String, ByVal ID_he As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer) As DataTable
            Return Connect.SelectTable("SELECT " & Cot & " FROM MARK_TongHopDiemKy k JOIN STU_HoSoSinhVien s ON s.ID_sv = k.ID_sv JOIN STU_Lop l ON l.ID_lop = s.ID_lop LEFT JOIN dmKhoa kh ON kh.ID_khoa = l.ID_khoa " &
                "WHERE l.ID_he = @ID_he AND k.Nam_hoc = @Nam_hoc" & DieuKien, {P("@ID_he", ID_he), P("@Nam_hoc", Nam_hoc), P("@Hoc_ky", Hoc_ky)})
        End Function
        ''' <summary>The classes of the list with their numbers of students (Tong_so).</summary>
        Private Function PhanLoaiLop(ByVal ID_lops As String) As DataTable
            ' An empty list gives 1 = 0 and therefore no rows. The LEFT JOIN keeps a class without
            ' students, with Tong_so 0.
            Dim Params As New List(Of SqlParameter)
            Dim ds As String = DanhSach("lop", ID_lops, Params)
            Return Connect.SelectTable("SELECT l.ID_lop, l.Ten_lop, COUNT(s.ID_sv) AS Tong_so FROM STU_Lop l LEFT JOIN STU_HoSoSinhVien s ON s.ID_lop = l.ID_lop WHERE " &
                If(ds = "", "1 = 0", "l.ID_lop IN (" & ds & ")") & " GROUP BY l.ID_lop, l.Ten_lop ORDER BY l.Ten_lop", Params.ToArray)
        End Function
        ' The credit classes the students of a training system registered in, in a term; with HOC_PHAN their modules and periods.
        Private Const HOC_PHAN As String = "COUNT(DISTINCT x.ID_mon) AS So_HP, COALESCE(SUM(COALESCE(m.Ly_thuyet, 0) + COALESCE(m.Thuc_hanh, 0) + COALESCE(m.Bai_tap, 0) + COALESCE(m.Bai_tap_lon, 0)), 0) AS TongSo_Tiet " &
            "FROM (SELECT DISTINCT r.ID_lop_tc, r.ID_mon FROM PLAN_SinhVienDangKy_TC r"
        Private Function DangKyTinChi(ByVal Cot As String, ByVal ID_he As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer, ByVal Ky_phu As Boolean) As DataTable
            ' Cot supplies both the select list and the start of FROM. The WHERE keeps
            ' registrations of students whose class belongs to system ID_he in the given term,
            ' year and Ky_phu.
            Dim sql As String = "SELECT " & Cot & " JOIN STU_HoSoSinhVien s ON s.ID_sv = r.ID_sv JOIN STU_Lop l ON l.ID_lop = s.ID_lop WHERE l.ID_he = @ID_he AND r.Nam_hoc = @Nam_hoc AND r.Hoc_ky = @Hoc_ky AND r.Ky_phu = @Ky_phu"
            ' Only HOC_PHAN opens a derived table of distinct class-subject pairs, so only then is
            ' it closed and joined to the credit class and its credit subject. The test compares
            ' string contents, so the HOC_PHAN constant itself must be passed. Missing period
            ' parts count as 0, so 30 theory hours with no practice sum to 30.
            If Cot = HOC_PHAN Then sql &= ") x LEFT JOIN PLAN_LopTinChi_TC t ON t.ID_lop_tc = x.ID_lop_tc LEFT JOIN PLAN_MonTinChi_TC m ON m.ID_mon_tc = t.ID_mon_tc"
            Return Connect.SelectTable(sql, {P("@ID_he", ID_he), P("@Nam_hoc", Nam_hoc), P("@Hoc_ky", Hoc_ky), P("@Ky_phu", Ky_phu)})
        End Function
        ''' <summary>Every sitting of a student's grade records (ID_dv "" and ID_dt 0: all), in the order given.</summary>
        Private Function ChiTietBangDiem(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_dt As Integer, ByVal Thu_tu As String) As DataTable
            ' Left joins keep a record whose subject is outside the programme, with empty
            ' So_hoc_trinh, and a record with no sitting, with empty sitting columns. Thu_tu is
            ' spliced into ORDER BY ahead of subject code and sitting number, so only fixed column
            ' lists belong there.
            Return Connect.SelectTable("SELECT d.ID_diem, d.ID_mon, m.Ky_hieu, m.Ten_mon, c.So_hoc_trinh, d.Hoc_ky, d.Nam_hoc, t.Lan_thi, t.Hoc_ky AS Hoc_ky_thi, t.Nam_hoc AS Nam_hoc_thi, t.Ky_phu, " &
                "t.Diem_thi, t.TBCMH, t.Diem_chu, t.Diem_so, t.Ghi_chu FROM MARK_Diem d JOIN dmMonHoc m ON m.ID_mon = d.ID_mon LEFT JOIN PLAN_ChuongTrinhDaoTaoChiTiet c ON c.ID_dt = d.ID_dt AND c.ID_mon = d.ID_mon " &
                "LEFT JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem WHERE d.ID_sv = @ID_sv AND (@ID_dv = '' OR d.ID_dv = @ID_dv) AND (@ID_dt = 0 OR d.ID_dt = @ID_dt) ORDER BY " & Thu_tu & ", m.Ky_hieu, t.Lan_thi",
                {P("@ID_sv", ID_sv), P("@ID_dv", ID_dv), P("@ID_dt", ID_dt)})
        End Function
        ''' <summary>
        ''' A student's terms: the credits scored in each and their credit-weighted average of Diem
        ''' ("TBCMH" on 10 points, "Diem_so" on 4), each record by its best sitting of the term.
        ''' </summary>
        Private Function TongHopDiemKySinhVien(ByVal ID_sv As String, ByVal Diem As String) As DataTable
            ' Diem is spliced in as a column name, so only the two names the wrappers pass are
            ' meant. Per record and sitting term the best value counts, and a record sat in two
            ' terms counts in each. Example: 4 credits at 7.0 and 3 credits at 8.5 give (28 +
            ' 25.5) / 7, rounded to 7.64.
            Return Connect.SelectTable("SELECT x.Nam_hoc, x.Hoc_ky, SUM(c.So_hoc_trinh) AS So_tin_chi, ROUND(SUM(x.Diem * c.So_hoc_trinh) / SUM(c.So_hoc_trinh), 2) AS TBCHT " &
                "FROM (SELECT ID_diem, Hoc_ky, Nam_hoc, MAX(" & Diem & ") AS Diem FROM MARK_DiemThi WHERE " & Diem & " IS NOT NULL GROUP BY ID_diem, Hoc_ky, Nam_hoc) x JOIN MARK_Diem d ON d.ID_diem = x.ID_diem " &
                "JOIN PLAN_ChuongTrinhDaoTaoChiTiet c ON c.ID_dt = d.ID_dt AND c.ID_mon = d.ID_mon AND c.Khong_tinh_TBCHT = 0 WHERE d.ID_sv = @ID_sv GROUP BY x.Nam_hoc, x.Hoc_ky ORDER BY x.Nam_hoc, x.Hoc_ky", {P("@ID_sv", ID_sv)})
        End Function
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap(ByVal ID_lops As String) As DataTable
            ' Class list with student counts.
            Return PhanLoaiLop(ID_lops)
        End Function
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap(ByVal ID_he As Integer, ByVal Nam_hoc As String) As DataTable
            ' Students with a main-term summary (Ky_phu 0) in the year, counted per term. Hoc_ky
            ' is passed as 0 because this tail does not use @Hoc_ky.
            Return PhanLoai("k.Hoc_ky, COUNT(*) AS So_SV", " AND k.Ky_phu = 0 GROUP BY k.Hoc_ky ORDER BY k.Hoc_ky", ID_he, Nam_hoc, 0)
        End Function
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_KhoiLuongGiangDay(ByVal ID_he As Integer, ByVal Nam_hoc As String) As DataTable
            ' Counts main terms and Ky_phu terms separately. Grouping uses the raw Ky_phu, while
            ' CONVERT to BIT shows any non-zero value as 1.
            Return PhanLoai("k.Hoc_ky, CONVERT(BIT, k.Ky_phu) AS Ky_phu, COUNT(*) AS So_SV", " GROUP BY k.Hoc_ky, k.Ky_phu ORDER BY k.Ky_phu, k.Hoc_ky", ID_he, Nam_hoc, 0)
        End Function
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_KQHT(ByVal ID_he As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer) As DataTable
            ' Number of students per ranking for one main term.
            Return PhanLoai(KQHT, " AND k.Hoc_ky = @Hoc_ky AND k.Ky_phu = 0 GROUP BY k.ID_xep_loai", ID_he, Nam_hoc, Hoc_ky)
        End Function
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_KQHT_KyPhu_(ByVal ID_he As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer) As DataTable
            ' The same count for Ky_phu terms, meaning any Ky_phu other than 0.
            Return PhanLoai(KQHT, " AND k.Hoc_ky = @Hoc_ky AND k.Ky_phu <> 0 GROUP BY k.ID_xep_loai", ID_he, Nam_hoc, Hoc_ky)
        End Function
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_KQHT_NEW(ByVal ID_he As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer) As DataTable
            ' Same result as HienThi_TELVILIOPhanLoaiKetQuaHocTap_KQHT.
            Return HienThi_TELVILIOPhanLoaiKetQuaHocTap_KQHT(ID_he, Nam_hoc, Hoc_ky)
        End Function
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_SoLopTinChi(ByVal ID_he As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer) As DataTable
            ' Number of distinct credit classes with at least one registered student of the system
            ' in the main term.
            Return DangKyTinChi("COUNT(DISTINCT r.ID_lop_tc) AS So_lop FROM PLAN_SinhVienDangKy_TC r", ID_he, Nam_hoc, Hoc_ky, False)
        End Function
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_SoLopTinChi_KyPhu_(ByVal ID_he As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer) As DataTable
            ' Same count for Ky_phu registrations.
            Return DangKyTinChi("COUNT(DISTINCT r.ID_lop_tc) AS So_lop FROM PLAN_SinhVienDangKy_TC r", ID_he, Nam_hoc, Hoc_ky, True)
        End Function
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_SoHocPhanTinChi(ByVal ID_he As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer) As DataTable
            ' Modules and total periods in the main term. Periods are summed once per
            ' class-subject pair because of the DISTINCT derived table. Example: two classes of
            ' one 45-period subject give So_HP 1 and TongSo_Tiet 90.
            Return DangKyTinChi(HOC_PHAN, ID_he, Nam_hoc, Hoc_ky, False)
        End Function
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_SoHocPhanTinChi_KyPhu_(ByVal ID_he As Integer, ByVal Nam_hoc As String, ByVal Hoc_ky As Integer) As DataTable
            ' Same figures for Ky_phu registrations.
            Return DangKyTinChi(HOC_PHAN, ID_he, Nam_hoc, Hoc_ky, True)
        End Function
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_TheoKhoa(ByVal ID_he As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            ' Students per faculty in one main term. Classes without a faculty are grouped under
            ' an empty ID_khoa and name.
            Return PhanLoai("l.ID_khoa, kh.Ten_khoa, COUNT(*) AS So_sv_khoa", " AND k.Hoc_ky = @Hoc_ky AND k.Ky_phu = 0 GROUP BY l.ID_khoa, kh.Ten_khoa ORDER BY l.ID_khoa", ID_he, Nam_hoc, Hoc_ky)
        End Function
        Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_TheoKy(ByVal ID_he As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            ' Faculty by ranking counts for one main term. Each faculty and ranking pair is one
            ' row.
            Return PhanLoai("l.ID_khoa, k.ID_xep_loai, COUNT(*) AS So_sv", " AND k.Hoc_ky = @Hoc_ky AND k.Ky_phu = 0 GROUP BY l.ID_khoa, k.ID_xep_loai", ID_he, Nam_hoc, Hoc_ky)
        End Function
        Public Function HienThi_ChiTietBangDiemSinhVien(ByVal ID_dv As String, ByVal ID_sv As String, ByVal ID_dt As Integer) As DataTable
            ' Ordered by the record's own term, so a retake is listed under the term the record
            ' belongs to.
            Return ChiTietBangDiem(ID_dv, ID_sv, ID_dt, "d.Nam_hoc, d.Hoc_ky")
        End Function
        Public Function HienThi_ChiTietBangDiemSinhVien_TheoKy(ByVal ID_sv As String) As DataTable
            ' All units and programmes, ordered by the sitting's term, so a retake appears under
            ' the term it was sat in. Records without a sitting sort first.
            Return ChiTietBangDiem("", ID_sv, 0, "t.Nam_hoc, t.Hoc_ky")
        End Function
        Public Function HienThi_TongHopDiem_DayDu_Ky_SinhVien_TheoKy(ByVal ID_sv As String) As DataTable
            ' Term averages on the 10-point average TBCMH.
            Return TongHopDiemKySinhVien(ID_sv, "TBCMH")
        End Function
        Public Function HienThi_TongHopDiem_DayDu_Ky_SinhVien_TheoKy_He4(ByVal ID_sv As String) As DataTable
            ' Term averages on the 4-point Diem_so.
            Return TongHopDiemKySinhVien(ID_sv, "Diem_so")
        End Function
#End Region

#Region "Eligibility, re-exams, graduation, certificates, second majors, spreadsheet checks"
        ''' <summary>
        ''' The students who owe the fee of sitting Lan_thi of a subject in a term; with a credit class
        ''' (or credit subject) given, only those registered in it.
        ''' </summary>
        Public Function DanhSachKhongDuDieuKienDuThi_TheoHocPhi(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Lan_thi As Integer, ByVal ID_mon_tc As Integer, ByVal ID_lop_tc As Integer) As DataTable
            ' DISTINCT collapses several debt rows of one student. With both credit class and
            ' credit subject at 0, every debtor of the sitting is listed; otherwise a registration
            ' must match whichever of them is non-zero. AND binds tighter than OR, so the first
            ' branch needs both zeros.
            Return Connect.SelectTable("SELECT DISTINCT s.ID_sv, s.Ma_sv, s.Ho_ten, s.Ngay_sinh, COALESCE(l.Ten_lop, '') AS Ten_lop FROM MARK_NoHocPhi n JOIN STU_HoSoSinhVien s ON s.ID_sv = n.ID_sv LEFT JOIN STU_Lop l ON l.ID_lop = s.ID_lop " &
                "WHERE n.ID_mon = @ID_mon AND n.Hoc_ky = @Hoc_ky AND n.Nam_hoc = @Nam_hoc AND n.Lan_thi = @Lan_thi AND (@ID_lop_tc = 0 AND @ID_mon_tc = 0 OR EXISTS (SELECT 1 FROM PLAN_SinhVienDangKy_TC r " &
                "JOIN PLAN_LopTinChi_TC c ON c.ID_lop_tc = r.ID_lop_tc WHERE r.ID_sv = s.ID_sv AND (@ID_lop_tc = 0 OR r.ID_lop_tc = @ID_lop_tc) AND (@ID_mon_tc = 0 OR c.ID_mon_tc = @ID_mon_tc))) ORDER BY s.Ma_sv",
                {P("@ID_mon", ID_mon), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc), P("@Lan_thi", Lan_thi), P("@ID_mon_tc", ID_mon_tc), P("@ID_lop_tc", ID_lop_tc)})
        End Function
        ''' <summary>Per subject, the students of the classes whose first sitting of the term failed (a letter that does not accumulate).</summary>
        Public Function HienThi_TELVILIOTongHopThiLai_DanhSach(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            ' Unit and class list are optional. Term and year are bound for an exact match on the
            ' sitting.
            Dim Params As New List(Of SqlParameter) From {P("@ID_dv", ID_dv), P("@Hoc_ky", Hoc_ky), P("@Nam_hoc", Nam_hoc)}
            Dim ds As String = DanhSach("lop", dsID_lop, Params)
            ' Counts students per subject whose first sitting in the term has a letter that does
            ' not accumulate. COALESCE makes a letter missing from the conversion table count as
            ' failing, while a sitting without a letter is skipped. Two failing records of one
            ' student in a subject count once.
            Return Connect.SelectTable("SELECT m.ID_mon, m.Ky_hieu, m.Ten_mon, COUNT(DISTINCT d.ID_sv) AS So_sv FROM MARK_Diem d JOIN STU_HoSoSinhVien s ON s.ID_sv = d.ID_sv JOIN dmMonHoc m ON m.ID_mon = d.ID_mon " &
                "JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem AND t.Lan_thi = 1 LEFT JOIN MARK_DiemQuyDoi q ON q.Diem_chu = t.Diem_chu " &
                "WHERE (@ID_dv = '' OR d.ID_dv = @ID_dv) AND t.Hoc_ky = @Hoc_ky AND t.Nam_hoc = @Nam_hoc AND COALESCE(t.Diem_chu, '') <> '' AND COALESCE(q.Tich_luy, 0) = 0" &
                If(ds = "", "", " AND s.ID_lop IN (" & ds & ")") & " GROUP BY m.ID_mon, m.Ky_hieu, m.Ten_mon ORDER BY m.Ky_hieu", Params.ToArray)
        End Function
        ''' <summary>Whether the student has a discipline decision at level MucXuLy or heavier.</summary>
        Public Function CheckMucKyLuat_HaLoaiTotNghiep(ByVal ID_sv As String, ByVal MucXuLy As Integer) As Boolean
            ' Any decision at or above the level gives True. For example, level 2 finds decisions
            ' at 2, 3 and higher.
            Return Dem("SELECT COUNT(*) FROM STU_KyLuat WHERE ID_sv = @ID_sv AND Muc_xu_ly >= @MucXuLy", P("@ID_sv", ID_sv), P("@MucXuLy", MucXuLy)) > 0
        End Function
        ''' <summary>The subjects of a certificate in a programme.</summary>
        Public Function LoaLoaiChungChi_DSMon(ByVal ID_dt As Integer, ByVal ID_chung_chi As Integer) As DataTable
            ' Subject IDs only, ordered by the link table's ID.
            Return Connect.SelectTable("SELECT ID_mon FROM MARK_LoaiChungChi_MonHoc WHERE ID_dt = @ID_dt AND ID_chung_chi = @ID_chung_chi ORDER BY ID", {P("@ID_dt", ID_dt), P("@ID_chung_chi", ID_chung_chi)})
        End Function
        ''' <summary>The terms in which the student accumulated a subject (a sitting with a letter that accumulates), one row each.</summary>
        Public Function Get_KyTichLuy(ByVal ID_sv As String) As DataTable
            ' A term in which several subjects were accumulated appears once, because of DISTINCT.
            ' Only letters the conversion table marks as accumulating count.
            Return Connect.SelectTable("SELECT DISTINCT t.Hoc_ky, t.Nam_hoc FROM MARK_Diem d JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem JOIN MARK_DiemQuyDoi q ON q.Diem_chu = t.Diem_chu " &
                "WHERE d.ID_sv = @ID_sv AND q.Tich_luy = 1 ORDER BY t.Nam_hoc, t.Hoc_ky", {P("@ID_sv", ID_sv)})
        End Function
        ''' <summary>A student by code, with ID_dt set only when the subject is in the student's programme.</summary>
        Public Function getSinhVienInfor_DiemExcel(ByVal ID_mon As Integer, ByVal Ma_sv As String) As DataTable
            ' Matched by student code. The LEFT JOIN on the programme keeps the student with an
            ' empty ID_dt when the subject is not in the plan, and an unknown code gives no rows.
            Return Connect.SelectTable("SELECT s.ID_sv, s.Ho_ten, c.ID_dt, l.Ten_lop FROM STU_HoSoSinhVien s LEFT JOIN STU_Lop l ON l.ID_lop = s.ID_lop " &
                "LEFT JOIN PLAN_ChuongTrinhDaoTaoChiTiet c ON c.ID_dt = s.ID_dt AND c.ID_mon = @ID_mon WHERE s.Ma_sv = @Ma_sv", {P("@ID_mon", ID_mon), P("@Ma_sv", Ma_sv)})
        End Function
        ''' <summary>
        ''' The grade records of a student in a subject with their sittings: ID_diem is the stored sitting
        ''' (empty for a record without one), ID_diem_main the record.
        ''' </summary>
        Public Function getDiemSinhVien_DiemExcel(ByVal ID_sv As Long, ByVal ID_mon As Integer, ByVal ID_dv As String) As DataTable
            ' A record without a sitting still yields one row: term and year fall back to the
            ' record's, Locked defaults to 0, and ID_diem is empty.
            Return Connect.SelectTable("SELECT t.ID_diem_thi AS ID_diem, d.ID_diem AS ID_diem_main, t.Lan_thi, COALESCE(t.Hoc_ky, d.Hoc_ky) AS Hoc_ky, COALESCE(t.Nam_hoc, d.Nam_hoc) AS Nam_hoc, t.Diem_thi, COALESCE(t.Locked, 0) AS Locked " &
                "FROM MARK_Diem d LEFT JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem WHERE d.ID_sv = @ID_sv AND d.ID_mon = @ID_mon AND (@ID_dv = '' OR d.ID_dv = @ID_dv) ORDER BY d.ID_diem, t.Lan_thi",
                {P("@ID_sv", ID_sv), P("@ID_mon", ID_mon), P("@ID_dv", ID_dv)})
        End Function
        ''' <summary>
        ''' The grade records of a student in a subject with their component marks (component
        ''' ID_thanh_phan, 0 = all): ID_diem is the stored mark, ID_diem_main the record.
        ''' </summary>
        Public Function getDiemThanhPhanSinhVien_DiemExcel(ByVal ID_sv As Long, ByVal ID_mon As Integer, ByVal ID_thanh_phan As Integer, ByVal ID_dv As String) As DataTable
            ' The component filter sits in the join condition, not the WHERE. A record without
            ' that component therefore still returns one row with an empty ID_diem instead of
            ' disappearing.
            Return Connect.SelectTable("SELECT tp.ID_diem_tp AS ID_diem, d.ID_diem AS ID_diem_main, tp.ID_thanh_phan, COALESCE(tp.Hoc_ky, d.Hoc_ky) AS Hoc_ky, COALESCE(tp.Nam_hoc, d.Nam_hoc) AS Nam_hoc, tp.Ty_le, tp.Diem, COALESCE(tp.Locked, 0) AS Locked_TP " &
                "FROM MARK_Diem d LEFT JOIN MARK_DiemThanhPhan tp ON tp.ID_diem = d.ID_diem AND (@ID_thanh_phan = 0 OR tp.ID_thanh_phan = @ID_thanh_phan) " &
                "WHERE d.ID_sv = @ID_sv AND d.ID_mon = @ID_mon AND (@ID_dv = '' OR d.ID_dv = @ID_dv) ORDER BY d.ID_diem, tp.ID_diem_tp",
                {P("@ID_sv", ID_sv), P("@ID_mon", ID_mon), P("@ID_thanh_phan", ID_thanh_phan), P("@ID_dv", ID_dv)})
        End Function
#End Region
    End Class
End Namespace
