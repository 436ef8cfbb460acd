' Loads grade records for a set of students into arrDiem, a list of TELVILIODiem objects that
' callers read and edit through Count, Add, Remove and the default indexer. Each constructor first
' stores the unit ID and the student table. It then calls a series of HienThi_TELVILIO* methods
' for conversion, classification, ranking, component and subject data, and calls a grade loader
' last. The grade loaders read flattened rows from Diem_DataAccess and fold consecutive rows that
' share an ID_diem into one TELVILIODiem. Each such object carries the component scores and exam
' attempts found in its rows, with duplicates skipped. The Mapping* helpers turn one DataRow into
' each object.
Namespace Bussines
Partial Public Class Diem_Bussines
    ''' <summary>
    ''' The unit is fixed to "P1" here rather than taken as a parameter. The *_NganhHoc2 variants
    ''' load data for the single subject ID_mon, and only the year-ranking and conversion lookups
    ''' are filled before the grades.
    ''' </summary>
    Public Sub New(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer, ByVal dtDanhSachSinhVien As DataTable)
        mID_dv = "P1"
        mdtDanhSachSinhVien = dtDanhSachSinhVien
        Me.HienThi_TELVILIOXepHangNamDaoTao()
        Me.HienThi_TELVILIODiemQuyDoi()
        ' Mon hoc trong diem
        Me.HienThi_TELVILIOThanhPhanMon_NganhHoc2(mID_dv, Hoc_ky, Nam_hoc, ID_mon, ID_dt)
        Me.HienThi_TELVILIOMonHocTrongDiem_NganhHoc2(mID_dv, 0, Hoc_ky, Nam_hoc, ID_dt)
        ' Diem cac mon thanh phan
        Me.HienThi_Diem_NganhHoc2(mID_dv, ID_dt, Hoc_ky, Nam_hoc, ID_mon)

    End Sub
    ''' <summary>
    ''' Passes 0 as the subject to the component loader, so components for every subject of the
    ''' classes in dsID_lop are loaded. Unlike the next overload, it neither reads system parameters
    ''' nor loads exam components before HienThi_TELVILIODiem runs.
    ''' </summary>
    Public Sub New(ByVal ID_dv As String, ByVal ID_bm_chinh As Integer _
                   , ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_lop As String, ByVal ID_dt As Integer, ByVal dtDanhSachSinhVien As DataTable, ByVal KyPhu As Boolean)
        mID_dv = ID_dv
        mdtDanhSachSinhVien = dtDanhSachSinhVien
        Me.HienThi_TELVILIOThanhPhanMon(ID_dv, Hoc_ky, Nam_hoc, 0, dsID_lop, False, False, "", 0, False)
        Me.HienThi_TELVILIODiemQuyDoi()
        Me.HienThi_TELVILIOXepLoaiHocTap()
        Me.HienThi_TELVILIOXepLoaiChungChi()
        Me.HienThi_TELVILIOXepHangHocLuc()
        Me.HienThi_TELVILIOXepLoaiHocTap_Thangdiem10()
        Me.HienThi_TELVILIOXepHangNamDaoTao()
        Me.HienThi_TELVILIOXepHangTotNghiep()
        Me.HienThi_TELVILIOMonHocTrongDiem(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, 0, ID_dt)
        Me.HienThi_TELVILIODiem(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, "", 0, ID_dt)
    End Sub
    Public Sub New(ByVal ID_dv As String, ByVal ID_bm_chinh As Integer _
                    , ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal dsID_lop As String, ByVal ID_dt As Integer, ByVal dtDanhSachSinhVien As DataTable, Optional ByVal sKy_thu As String = "", Optional ByVal All_MonCC As Boolean = False)
        mID_dv = ID_dv

        mdtDanhSachSinhVien = dtDanhSachSinhVien
        ' System parameters are read first, before any loader, and the grade rows are loaded last.
        Me.Doc_tham_so_he_thong()
        Me.HienThi_TELVILIOThanhPhanMon(ID_dv, Hoc_ky, Nam_hoc, 0, dsID_lop, False, False, "", 0, False)
        Me.HienThi_TELVILIOThanhPhanThi(ID_dv, Hoc_ky, Nam_hoc, 0, dsID_lop, False, False, "", 0, 0, 0)
        Me.HienThi_TELVILIODiemQuyDoi()
        Me.HienThi_TELVILIOXepLoaiHocTap()
        Me.HienThi_TELVILIOXepLoaiChungChi()
        Me.HienThi_TELVILIOXepHangHocLuc()
        Me.HienThi_TELVILIOXepLoaiHocTap_Thangdiem10()
        Me.HienThi_TELVILIOXepHangNamDaoTao()
        Me.HienThi_TELVILIOXepHangTotNghiep()
        Me.HienThi_TELVILIOXepHangTotNghiep_H10()
        ' Both branches pass the same flag value as All_MonCC, together with sKy_thu, to the
        ' subject loader.
        If All_MonCC = True Then
            Me.HienThi_TELVILIOMonHocTrongDiem(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, 0, ID_dt, sKy_thu, All_MonCC)
        Else
            Me.HienThi_TELVILIOMonHocTrongDiem(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, 0, ID_dt, sKy_thu, False)
        End If

        Me.HienThi_TELVILIODiem(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, "", 0, ID_dt)
    End Sub
    ''' <summary>
    ''' Counts the records the constructor's loader added, adjusted by any later Add or Remove.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return arrDiem.Count
        End Get
    End Property

    Public Sub Add(ByVal TELVILIODiem As TELVILIO.Objects.TELVILIODiem)
        arrDiem.Add(TELVILIODiem)
    End Sub

    Public Sub Remove(ByVal idx As Integer)
        ' Removing shifts every later record down one index, so indices callers saved earlier may
        ' now point elsewhere.
        arrDiem.RemoveAt(idx)
    End Sub

    Default Public Property TELVILIODiem(ByVal idx As Integer) As TELVILIO.Objects.TELVILIODiem
        Get
            ' Throws InvalidCastException if something other than a TELVILIODiem was stored at idx.
            Return CType(arrDiem(idx), TELVILIO.Objects.TELVILIODiem)
        End Get
        Set(ByVal Value As TELVILIO.Objects.TELVILIODiem)
            arrDiem(idx) = Value
        End Set
    End Property

    Public ReadOnly Property TELVILIOMonHoc() As TELVILIO.Objects.TELVILIOChuongTrinhDaoTaoChiTiet
        Get
            Return dsMonHoc
        End Get
    End Property

    Public ReadOnly Property TELVILIOThanhPhanDiem() As TELVILIO.Objects.TELVILIOThanhPhanDiem
        Get
            Return dsThanhPhanDiem
        End Get
    End Property
    Public Property dtNhom() As DataTable
        Get
            Return mdtNhom
        End Get
        Set(ByVal Value As DataTable)
            mdtNhom = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds one band per row, each holding an ID_xep_loai, a Tu_diem..Den_diem range and a label,
    ''' and appends them in row order. Nothing is cleared first, so a second call would add the
    ''' bands again.
    ''' </summary>
    Private Sub HienThi_TELVILIOXepLoaiHocTap_Thangdiem10()
        Dim dtbData As DataTable
        Dim cls As New TELVILIO.DataAccess.Diem_DataAccess
        dtbData = cls.HienThi_TELVILIOXepLoaiHocTap_thangdiem10
        For cnt As Integer = 0 To dtbData.Rows.Count - 1
            Dim obj As New TELVILIO.Objects.TELVILIOXeploaihoctap_thangdiem10
            obj.ID_xep_loai = dtbData.Rows(cnt)("ID_xep_loai")
            obj.Tu_diem = dtbData.Rows(cnt)("Tu_diem")
            obj.Den_diem = dtbData.Rows(cnt)("Den_diem")
            obj.Xep_loai = dtbData.Rows(cnt)("Xep_loai")
            Me.dsXepLoaiHocTap_thangdiem10.Add(obj)
        Next cnt
    End Sub
    ''' <summary>
    ''' Copies only the header fields. A DBNull in any of these columns throws during the implicit
    ''' conversion. The component and exam lists are left as the new object created them and are
    ''' filled by the caller.
    ''' </summary>
    Private Function MappingDiem(ByVal dr As DataRow) As TELVILIO.Objects.TELVILIODiem
        Dim obj As New TELVILIO.Objects.TELVILIODiem
        obj.ID_diem = dr("ID_diem")
        obj.ID_dv = dr("ID_dv")
        obj.ID_sv = dr("ID_sv")
        obj.ID_mon = dr("ID_mon")
        obj.ID_dt = dr("ID_dt")
        obj.Hoc_ky = dr("Hoc_ky")
        obj.Nam_hoc = dr("Nam_hoc")
        obj.Tinh_tich_luy = dr("Tinh_tich_luy")
        obj.Duyet = dr("Duyet")
        Return obj
    End Function
    Private Function MappingDiemThanhPhan(ByVal dr As DataRow) As TELVILIO.Objects.TELVILIODiemThanhPhan
        Dim obj As New TELVILIO.Objects.TELVILIODiemThanhPhan
        obj.ID_thanh_phan = dr("ID_thanh_phan")
        obj.Ty_le = dr("Ty_le")
        obj.Nhom = dr("Nhom")
        obj.Ty_le_nhom = dr("Ty_le_nhom")

        ' An empty cell leaves Diem at its default. TryParse writes 0 when the text is not a
        ' number, so "8.5" gives 8.5 and "abc" gives 0.
        If dr("Diem").ToString <> "" Then
            Dim s As String
            s = dr("Diem")
            Double.TryParse(s, obj.Diem)
        End If
        ' The remaining optional fields are set only when the cell text is non-empty, so DBNull
        ' values leave the defaults in place.
        If dr("Ly_do").ToString <> "" Then obj.Ly_do = dr("Ly_do")
        If dr("Locked_tp").ToString <> "" Then obj.Locked = dr("Locked_tp")
        If dr("Hoc_ky_TP").ToString <> "" Then obj.Hoc_ky_TP = dr("Hoc_ky_TP")
        If dr("Nam_hoc_TP").ToString <> "" Then obj.Nam_hoc_TP = dr("Nam_hoc_TP")
        If dr("Ky_phu").ToString <> "" Then obj.Ky_phu = dr("Ky_phu")

        Return obj
    End Function
    Private Function MappingDiemThi(ByVal dr As DataRow) As TELVILIO.Objects.TELVILIODiemThi
        Dim obj As New TELVILIO.Objects.TELVILIODiemThi
        ' Lan_thi, Locked, Hoc_ky_thi and Nam_hoc_thi have no empty check, so every exam row must
        ' carry values for them.
        obj.Lan_thi = dr("Lan_thi")
        If dr("Diem_thi").ToString <> "" Then
            Double.TryParse(dr("Diem_thi").ToString, obj.Diem_thi)
        End If
        If dr("TBCMH").ToString <> "" Then
            Double.TryParse(dr("TBCMH").ToString, obj.TBCMH)
        End If
        ' The letter grade is trimmed, so padded text from the source compares cleanly.
        If dr("Diem_chu").ToString <> "" Then obj.Diem_chu = dr("Diem_chu").ToString.Trim

        If dr("Diem_so").ToString <> "" Then
            Double.TryParse(dr("Diem_so").ToString, obj.Diem_so)
        End If
        obj.Ghi_chu = dr("Ghi_chu").ToString
        obj.Locked = dr("Locked")
        obj.Hoc_ky_thi = dr("Hoc_ky_thi")
        obj.Nam_hoc_thi = dr("Nam_hoc_thi")

        ' When the table has Ky_phu_thi, that value fills both Ky_phu and Ky_dang_ky. Otherwise
        ' only Ky_phu is set and Ky_dang_ky keeps its default. This matters because
        ' HienThi_TELVILIODiem removes duplicate exams by Ky_dang_ky.
        If dr.Table.Columns.Contains("Ky_phu_thi") Then
            If dr("Ky_phu_thi").ToString <> "" Then
                obj.Ky_phu = dr("Ky_phu_thi")
                obj.Ky_dang_ky = dr("Ky_phu_thi")
            End If
        Else
            If dr("Ky_phu").ToString <> "" Then obj.Ky_phu = dr("Ky_phu")
        End If

        ' Both fields are left empty here. HienThi_SoBaoDanh_SoPhach is the method that reads
        ' those values.
        obj.So_phach = ""
        obj.So_bao_danh = ""

        Return obj
    End Function
    Private Sub HienThi_TELVILIODiem(ByVal ID_dv As String, ByVal dsID_lop As String, Optional ByVal Hoc_ky As Integer = 0 _
                                , Optional ByVal Nam_hoc As String = "", Optional ByVal dsID_sv As String = "" _
                                , Optional ByVal ID_mon As Integer = 0, Optional ByVal ID_dt As Integer = 0)
        ' Any exception is passed on to the caller. arrDiem keeps the records added before the
        ' failure.
        Try
            Dim dtbData As DataTable

            Dim obj As TELVILIO.DataAccess.Diem_DataAccess
            obj = New TELVILIO.DataAccess.Diem_DataAccess
            Dim cnt As Integer
            Dim oTELVILIODiem As New TELVILIO.Objects.TELVILIODiem
            Dim oTELVILIODiemThanhPhan As TELVILIO.Objects.TELVILIODiemThanhPhan
            Dim oTELVILIODiemThi As TELVILIO.Objects.TELVILIODiemThi
            Dim ID_diem As Integer = 0
            ' Grouping compares each row only with the previous one, so rows of one ID_diem must
            ' be adjacent. For ID_diem rows 5, 5, 7, 5 the result is three records, and the second
            ' 5 opens a new one.
            dtbData = obj.TKB_TongHopDiemDanhSach(ID_dv, dsID_lop, Hoc_ky, Nam_hoc, dsID_sv, ID_mon, ID_dt)
            If dtbData.Rows.Count > 0 Then
                For cnt = 0 To dtbData.Rows.Count - 1
                    If dtbData.Rows(cnt)("ID_SV").ToString = "18094" And dtbData.Rows(cnt)("ID_Mon") = 564 Then
                        dtbData.Rows(cnt)("ID_SV") = "18094"
                    End If

                    ' ID_diem starts at 0, so the first row opens a group. The cnt > 0 guard keeps
                    ' the placeholder object created before the loop out of arrDiem. Each later
                    ' change of ID_diem adds the finished group before starting the next.
                    If ID_diem <> dtbData.Rows(cnt)("ID_diem") Then
                        If cnt > 0 Then
                            arrDiem.Add(oTELVILIODiem)
                        End If
                        oTELVILIODiem = New TELVILIO.Objects.TELVILIODiem
                        oTELVILIODiem = Me.MappingDiem(dtbData.Rows(cnt))
                    End If


                    ' Prefixing "0" makes an empty or null ID_diem_tp read as 0, so rows without a
                    ' component skip this block. For example, "" becomes "0" (0) and "12" becomes
                    ' "012" (12).
                    If CInt("0" & dtbData.Rows(cnt)("ID_diem_tp").ToString) > 0 Then
                        oTELVILIODiemThanhPhan = New TELVILIO.Objects.TELVILIODiemThanhPhan
                        oTELVILIODiemThanhPhan = Me.MappingDiemThanhPhan(dtbData.Rows(cnt))
                        ' The same component can appear on several rows of one group, once per
                        ' exam row. Tim_idx returns -1 only when no entry matches on
                        ' ID_thanh_phan, term, year and Ky_phu, so a single copy is kept.
                        If oTELVILIODiem.dsDiemThanhPhan.Tim_idx(oTELVILIODiemThanhPhan.ID_thanh_phan, oTELVILIODiemThanhPhan.Hoc_ky_TP, oTELVILIODiemThanhPhan.Nam_hoc_TP, oTELVILIODiemThanhPhan.Ky_phu) = -1 Then
                            oTELVILIODiem.dsDiemThanhPhan.Add(oTELVILIODiemThanhPhan)
                        End If
                    End If

                    If CInt("0" & dtbData.Rows(cnt)("ID_diem_thi").ToString) = 1634 Then
                        dtbData.Rows(cnt)("ID_diem_thi") = 1634
                    End If
                    If CInt("0" & dtbData.Rows(cnt)("ID_diem_thi").ToString) > 0 Then
                        oTELVILIODiemThi = New TELVILIO.Objects.TELVILIODiemThi
                        oTELVILIODiemThi = Me.MappingDiemThi(dtbData.Rows(cnt))
                        ' Exam attempts are told apart by term, year, attempt number and
                        ' Ky_dang_ky. Rows repeated for other components therefore add no second
                        ' copy.
                        If oTELVILIODiem.dsDiemThi.idx_diem_thi(oTELVILIODiemThi.Hoc_ky_thi, oTELVILIODiemThi.Nam_hoc_thi, oTELVILIODiemThi.Lan_thi, oTELVILIODiemThi.Ky_dang_ky) = -1 Then
                            oTELVILIODiem.dsDiemThi.Add(oTELVILIODiemThi)
                        End If
                    End If
                    ' This is stored after the row is processed, so the next row compares against
                    ' the group it belongs to.
                    ID_diem = dtbData.Rows(cnt)("ID_diem")
                Next cnt
                ' The last group is never added inside the loop, so it is added here. It is
                ' dropped only if the final row's ID_diem is 0.
                If ID_diem > 0 Then
                    arrDiem.Add(oTELVILIODiem)
                End If
            End If


        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' This uses the same row grouping as HienThi_TELVILIODiem but has no Try, so data errors reach
    ''' the caller.
    ''' </summary>
    Private Sub HienThi_TELVILIODiem_ToChucThi(ByVal ID_dv As String, Optional ByVal Hoc_ky As Integer = 0 _
                                , Optional ByVal Nam_hoc As String = "", Optional ByVal dsID_sv As String = "" _
                                , Optional ByVal ID_mon As Integer = 0)

        Dim dtbData As DataTable

        Dim obj As TELVILIO.DataAccess.Diem_DataAccess
        obj = New TELVILIO.DataAccess.Diem_DataAccess
        Dim cnt As Integer
        Dim oTELVILIODiem As New TELVILIO.Objects.TELVILIODiem
        Dim oTELVILIODiemThanhPhan As TELVILIO.Objects.TELVILIODiemThanhPhan
        Dim oTELVILIODiemThi As TELVILIO.Objects.TELVILIODiemThi
        Dim ID_diem As Integer = 0
        ' Filters by unit, term, year, students and subject only, with no class list or training
        ' program. The grouping rules and the "0" prefix handling match HienThi_TELVILIODiem.
        dtbData = obj.HienThi_TELVILIODiem_TongHop_DanhSach_ToChuThi(ID_dv, Hoc_ky, Nam_hoc, dsID_sv, ID_mon)
        If dtbData.Rows.Count > 0 Then
            For cnt = 0 To dtbData.Rows.Count - 1
                If dtbData.Rows(cnt)("ID_sv") = 12616 Then
                    dtbData.Rows(cnt)("ID_SV") = 12616
                End If
                ' Depends on the same row ordering: rows of one ID_diem must be adjacent, or the
                ' record splits into several objects.
                If ID_diem <> dtbData.Rows(cnt)("ID_diem") Then
                    If cnt > 0 Then
                        arrDiem.Add(oTELVILIODiem)
                    End If
                    oTELVILIODiem = New TELVILIO.Objects.TELVILIODiem
                    oTELVILIODiem = Me.MappingDiem(dtbData.Rows(cnt))
                End If


                If CInt("0" & dtbData.Rows(cnt)("ID_diem_tp").ToString) > 0 Then
                    oTELVILIODiemThanhPhan = New TELVILIO.Objects.TELVILIODiemThanhPhan
                    oTELVILIODiemThanhPhan = Me.MappingDiemThanhPhan(dtbData.Rows(cnt))
                    If oTELVILIODiem.dsDiemThanhPhan.Tim_idx(oTELVILIODiemThanhPhan.ID_thanh_phan, oTELVILIODiemThanhPhan.Hoc_ky_TP, oTELVILIODiemThanhPhan.Nam_hoc_TP, oTELVILIODiemThanhPhan.Ky_phu) = -1 Then
                        oTELVILIODiem.dsDiemThanhPhan.Add(oTELVILIODiemThanhPhan)
                    End If
                End If

                If CInt("0" & dtbData.Rows(cnt)("ID_diem_thi").ToString) = 1634 Then
                    dtbData.Rows(cnt)("ID_diem_thi") = 1634
                End If
                If CInt("0" & dtbData.Rows(cnt)("ID_diem_thi").ToString) > 0 Then
                    oTELVILIODiemThi = New TELVILIO.Objects.TELVILIODiemThi
                    oTELVILIODiemThi = Me.MappingDiemThi(dtbData.Rows(cnt))
                    ' The fourth key here is Ky_phu, not Ky_dang_ky as in HienThi_TELVILIODiem.
                    If oTELVILIODiem.dsDiemThi.idx_diem_thi(oTELVILIODiemThi.Hoc_ky_thi, oTELVILIODiemThi.Nam_hoc_thi, oTELVILIODiemThi.Lan_thi, oTELVILIODiemThi.Ky_phu) = -1 Then
                        oTELVILIODiem.dsDiemThi.Add(oTELVILIODiemThi)
                    End If
                End If
                ID_diem = dtbData.Rows(cnt)("ID_diem")
            Next cnt
            ' Adds the final group, which the loop leaves pending.
            If ID_diem > 0 Then
                arrDiem.Add(oTELVILIODiem)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Each row becomes its own TELVILIODiem with no grouping by ID_diem. Component values are
    ''' written straight onto dsDiemThanhPhan.
    ''' </summary>
    Private Sub HienThi_TELVILIODiem_TinChi(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal ID_mon_tc As Integer, ByVal ID_lop_tc As Integer)

        Dim dtbData As DataTable

        Dim obj As TELVILIO.DataAccess.Diem_DataAccess
        obj = New TELVILIO.DataAccess.Diem_DataAccess
        Dim cnt As Integer

        Dim ID_diem As Integer = 0
        ' There is no grouping and no Try, so a failing row stops the loop. Records already added
        ' stay in arrDiem.
        dtbData = obj.HienThi_TELVILIODiem_TongHopTinChi_DanhSach(ID_dv, Hoc_ky, Nam_hoc, ID_mon, ID_lop_tc, ID_mon_tc)
        For cnt = 0 To dtbData.Rows.Count - 1
            Dim o_Diem As TELVILIO.Objects.TELVILIODiem
            o_Diem = New TELVILIO.Objects.TELVILIODiem
            o_Diem.ID_mon = dtbData.Rows(cnt)("ID_mon")
            o_Diem.ID_sv = dtbData.Rows(cnt)("ID_sv")
            ' None of these columns is checked for empty values, unlike in MappingDiemThanhPhan,
            ' so a DBNull throws during conversion.
            o_Diem.dsDiemThanhPhan.Diem = dtbData.Rows(cnt)("Diem")
            o_Diem.dsDiemThanhPhan.Ty_le = dtbData.Rows(cnt)("Ty_le")
            o_Diem.dsDiemThanhPhan.Nhom = dtbData.Rows(cnt)("Nhom")
            o_Diem.dsDiemThanhPhan.Ten_nhom = dtbData.Rows(cnt)("Ten_nhom")

            o_Diem.dsDiemThanhPhan.Ty_le_nhom = dtbData.Rows(cnt)("Ty_le_nhom")
            o_Diem.Hoc_ky = dtbData.Rows(cnt)("Hoc_ky")
            o_Diem.Nam_hoc = dtbData.Rows(cnt)("Nam_hoc")
            arrDiem.Add(o_Diem)
        Next cnt

    End Sub
    ''' <summary>
    ''' The results come back only through the ByRef So_bao_danh and So_phach arguments, which the
    ''' data access call fills.
    ''' </summary>
    Private Sub HienThi_SoBaoDanh_SoPhach(ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Lan_thi As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByRef So_bao_danh As String, ByRef So_phach As String)
        Dim obj As TELVILIO.DataAccess.Diem_DataAccess
        obj = New TELVILIO.DataAccess.Diem_DataAccess
        obj.HienThi_SoBaoDanh_SoPhach(ID_sv, ID_mon, Lan_thi, Hoc_ky, Nam_hoc, So_bao_danh, So_phach)
    End Sub

End Class
End Namespace
