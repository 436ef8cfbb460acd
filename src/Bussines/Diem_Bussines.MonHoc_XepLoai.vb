' Loads subjects and grading lookup tables from the data-access layer into the class's lists:
' dsMonHoc, dsDiemQuyDoi, dsXepLoaiHocTap and the others. Each loader asks a data-access object
' for a DataTable, builds one object per row by copying named columns, and appends the object to
' its list. No loader clears its list first, so calling one twice appends the same rows again.
' Only the subject loaders that compare ID_mon avoid that. Every subject loader writes to the same
' dsMonHoc, so the order in which they run decides which copy of a subject is kept.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Namespace Bussines
Partial Public Class Diem_Bussines

#Region " Private members "

#End Region

#Region " Interfaces of this class "

    ''' <summary>
    ''' Appends one subject for every row that the data-access query returns for dsID_dt and
    ''' ID_bm_chinh. It does not check dsMonHoc for subjects already loaded, so a subject already
    ''' present, or repeated in the table, is added twice. Columns are assigned raw, without the
    ''' empty-value defaults that the HienThi_TELVILIOMonHocTrongDiem loaders apply.
    ''' </summary>
    Private Sub HienThi_TELVILIOMonHocTrongCTDT(ByVal dsID_dt As String, ByVal ID_bm_chinh As Integer)
        Dim _ChuongTrinhDaoTao_DataAccess As New ChuongTrinhDaoTao_DataAccess
        Dim _TELVILIOBoMon As TELVILIOChuongTrinhDaoTaoChiTiet
        Dim _tblTELVILIOBoMon As DataTable
        _tblTELVILIOBoMon = _ChuongTrinhDaoTao_DataAccess.HienThi_TELVILIOMonHocTrongCTDT(dsID_dt, ID_bm_chinh)
        For i As Integer = 0 To _tblTELVILIOBoMon.Rows.Count - 1
            _TELVILIOBoMon = New TELVILIOChuongTrinhDaoTaoChiTiet
            _TELVILIOBoMon.ID_mon = _tblTELVILIOBoMon.Rows(i).Item("ID_mon")
            _TELVILIOBoMon.Ky_hieu = _tblTELVILIOBoMon.Rows(i).Item("Ky_hieu")
            _TELVILIOBoMon.Ten_mon = _tblTELVILIOBoMon.Rows(i).Item("Ten_mon")
            _TELVILIOBoMon.So_hoc_trinh = _tblTELVILIOBoMon.Rows(i).Item("So_hoc_trinh")
            _TELVILIOBoMon.Ky_thu = _tblTELVILIOBoMon.Rows(i).Item("Ky_thu")
            _TELVILIOBoMon.Nhom_tu_chon = _tblTELVILIOBoMon.Rows(i).Item("Nhom_tu_chon")
            _TELVILIOBoMon.Khong_tinh_TBCHT = _tblTELVILIOBoMon.Rows(i).Item("Khong_tinh_TBCHT")
            _TELVILIOBoMon.Mon_tot_nghiep = _tblTELVILIOBoMon.Rows(i).Item("Mon_tot_nghiep")
            dsMonHoc.Add(_TELVILIOBoMon)
        Next
    End Sub

    ''' <summary>
    ''' Adds to dsMonHoc the subjects returned for the given filters, skipping any whose ID_mon is
    ''' already in the list. A non-empty Ky_thu switches to the TheoTienDo query, which receives
    ''' only ID_bm_chinh, Ky_thu and ID_dt. In that case ID_dv, dsID_lop, Hoc_ky, Nam_hoc and ID_sv
    ''' have no effect.
    ''' </summary>
    Private Sub HienThi_TELVILIOMonHocTrongDiem(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal ID_bm_chinh As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal ID_sv As String = "", Optional ByVal ID_dt As Integer = 0, Optional ByVal Ky_thu As String = "", Optional ByVal All_MonCC As Boolean = False)
        ' mục đích để chỉ lấy được các môn chứng chỉ cho click cách cán đối với bảng điểm theo thang điểm 10
        Try

            Dim _ChuongTrinhDaoTao_DataAccess As New ChuongTrinhDaoTao_DataAccess
            Dim _tblTELVILIOMonHoc As DataTable
            Dim IsExist As Boolean = False
            ' The test is on the string parameter. An empty Ky_thu runs the general query with
            ' every filter, while any other text, even "0", selects the TheoTienDo query.
            If Ky_thu <> "" Then
                _tblTELVILIOMonHoc = _ChuongTrinhDaoTao_DataAccess.HienThi_TELVILIOMonHocTrongDiem_TheoTienDo(ID_bm_chinh, Ky_thu, ID_dt)
            Else
                _tblTELVILIOMonHoc = _ChuongTrinhDaoTao_DataAccess.HienThi_TELVILIOMonHocTrongDiem(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, ID_sv, ID_dt)
            End If
            For i As Integer = 0 To _tblTELVILIOMonHoc.Rows.Count - 1
                ' With All_MonCC set, an empty Khong_tinh_TBCHT counts as False, so that row is
                ' skipped just like one whose value is False. Only rows flagged True go on to the
                ' duplicate check.
                If All_MonCC = True Then
                    'phần này mục đích để chỉ lấy được các môn chứng chỉ
                    If IIf(_tblTELVILIOMonHoc.Rows(i).Item("Khong_tinh_TBCHT").ToString = "", False, _tblTELVILIOMonHoc.Rows(i).Item("Khong_tinh_TBCHT")) = False Then
                        Continue For
                    End If
                End If
                Dim _TELVILIOBoMon_CTDTChiTiet As New TELVILIOChuongTrinhDaoTaoChiTiet
                ' IsExist starts True and means the subject is not yet in dsMonHoc. The inner scan
                ' compares ID_mon as text, sets IsExist to False on any match and does not stop
                ' early. Each accepted subject is added to dsMonHoc at once, so a repeat in the
                ' same table is skipped too. For example, rows with ID_mon 5, 7, 5 add 5 and 7,
                ' and the second 5 is dropped along with its own Ky_thu and other columns.
                IsExist = True
                For j As Integer = 0 To dsMonHoc.Count - 1
                    If _tblTELVILIOMonHoc.Rows(i).Item("ID_mon").ToString = dsMonHoc(j).ID_mon.ToString Then
                        IsExist = False
                    End If
                Next

                If IsExist Then
                    _TELVILIOBoMon_CTDTChiTiet.ID_mon = _tblTELVILIOMonHoc.Rows(i).Item("ID_mon")
                    ' ID_dt and STT_mon are assigned only when the column is non-empty. For a
                    ' DBNull, the new object keeps the value these properties had when it was
                    ' created.
                    If _tblTELVILIOMonHoc.Rows(i).Item("ID_dt").ToString <> "" Then
                        _TELVILIOBoMon_CTDTChiTiet.ID_dt = _tblTELVILIOMonHoc.Rows(i).Item("ID_dt")
                    End If
                    If _tblTELVILIOMonHoc.Rows(i).Item("STT_mon").ToString <> "" Then
                        _TELVILIOBoMon_CTDTChiTiet.STT_mon = _tblTELVILIOMonHoc.Rows(i).Item("STT_mon")
                    End If
                    _TELVILIOBoMon_CTDTChiTiet.Ky_hieu = _tblTELVILIOMonHoc.Rows(i).Item("Ky_hieu").ToString
                    _TELVILIOBoMon_CTDTChiTiet.Ten_mon = _tblTELVILIOMonHoc.Rows(i).Item("Ten_mon").ToString
                    _TELVILIOBoMon_CTDTChiTiet.Ten_tieng_anh = _tblTELVILIOMonHoc.Rows(i).Item("Ten_tieng_anh").ToString
                    ' An empty value becomes 0. Otherwise the column's text is converted
                    ' implicitly to the property type, and text that does not convert throws to
                    ' the caller.
                    _TELVILIOBoMon_CTDTChiTiet.He_so_diem = IIf(_tblTELVILIOMonHoc.Rows(i).Item("He_so_diem").ToString = "", 0, _tblTELVILIOMonHoc.Rows(i).Item("He_so_diem").ToString)
                    _TELVILIOBoMon_CTDTChiTiet.So_hoc_trinh = IIf(_tblTELVILIOMonHoc.Rows(i).Item("So_hoc_trinh").ToString = "", 0, _tblTELVILIOMonHoc.Rows(i).Item("So_hoc_trinh").ToString)
                    _TELVILIOBoMon_CTDTChiTiet.Kien_thuc = IIf(_tblTELVILIOMonHoc.Rows(i).Item("Kien_thuc").ToString = "", 0, _tblTELVILIOMonHoc.Rows(i).Item("Kien_thuc").ToString)
                    ' The flag columns here and below follow the same empty-value rule, but
                    ' default to False instead of 0. Non-empty text such as "True" is converted
                    ' back to Boolean on assignment.
                    _TELVILIOBoMon_CTDTChiTiet.Mon_chuan_dau_ra = IIf(_tblTELVILIOMonHoc.Rows(i).Item("Mon_chuan_dau_ra").ToString = "", False, _tblTELVILIOMonHoc.Rows(i).Item("Mon_chuan_dau_ra").ToString)
                    _TELVILIOBoMon_CTDTChiTiet.Mon_tot_nghiep = IIf(_tblTELVILIOMonHoc.Rows(i).Item("Mon_tot_nghiep").ToString = "", False, _tblTELVILIOMonHoc.Rows(i).Item("Mon_tot_nghiep").ToString)
                    ' An explicit If is used here rather than IIf, and it gives 0 when the column
                    ' is empty.
                    If _tblTELVILIOMonHoc.Rows(i).Item("Ky_thu").ToString <> "" Then
                        _TELVILIOBoMon_CTDTChiTiet.Ky_thu = _tblTELVILIOMonHoc.Rows(i).Item("Ky_thu")
                    Else
                        _TELVILIOBoMon_CTDTChiTiet.Ky_thu = 0
                    End If
                    _TELVILIOBoMon_CTDTChiTiet.Nhom_tu_chon = IIf(_tblTELVILIOMonHoc.Rows(i).Item("Nhom_tu_chon").ToString = "", 0, _tblTELVILIOMonHoc.Rows(i).Item("Nhom_tu_chon").ToString)
                    _TELVILIOBoMon_CTDTChiTiet.Khong_tinh_TBCHT = IIf(_tblTELVILIOMonHoc.Rows(i).Item("Khong_tinh_TBCHT").ToString = "", False, _tblTELVILIOMonHoc.Rows(i).Item("Khong_tinh_TBCHT").ToString)
                    _TELVILIOBoMon_CTDTChiTiet.Tu_chon = IIf(_tblTELVILIOMonHoc.Rows(i).Item("Tu_chon").ToString = "", False, _tblTELVILIOMonHoc.Rows(i).Item("Tu_chon").ToString)
                    'mon tuong duong
                    If _tblTELVILIOMonHoc.Rows(i).Item("Id_mon_td").ToString <> "" Then
                        _TELVILIOBoMon_CTDTChiTiet.Id_mon_td = _tblTELVILIOMonHoc.Rows(i).Item("Id_mon_td")
                    End If
                    If _tblTELVILIOMonHoc.Rows(i).Item("So_mon_td").ToString <> "" Then
                        _TELVILIOBoMon_CTDTChiTiet.So_mon_td = _tblTELVILIOMonHoc.Rows(i).Item("So_mon_td")
                    End If

                    dsMonHoc.Add(_TELVILIOBoMon_CTDTChiTiet)
                End If
            Next
        Catch ex As Exception
            ' Rethrows the original exception with its stack trace. Subjects added to dsMonHoc
            ' before the failing row stay in the list, so a caller that retries gets the rest
            ' appended after them.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Shorter overload that always runs the general query and has no certificate filter. It
    ''' defaults ID_sv to "0" rather than an empty string and sets fewer properties on each subject.
    ''' Duplicates are skipped by ID_mon exactly as in the longer overload, using the same inverted
    ''' IsExist flag.
    ''' </summary>
    Private Sub HienThi_TELVILIOMonHocTrongDiem(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal ID_bm_chinh As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal ID_sv As String = "0", Optional ByVal ID_dt As Integer = 0)
        Try

            Dim _ChuongTrinhDaoTao_DataAccess As New ChuongTrinhDaoTao_DataAccess
            Dim _tblTELVILIOMonHoc As DataTable
            Dim IsExist As Boolean = False
            _tblTELVILIOMonHoc = _ChuongTrinhDaoTao_DataAccess.HienThi_TELVILIOMonHocTrongDiem(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, ID_sv, ID_dt)
            For i As Integer = 0 To _tblTELVILIOMonHoc.Rows.Count - 1
                Dim _TELVILIOBoMon_CTDTChiTiet As New TELVILIOChuongTrinhDaoTaoChiTiet
                IsExist = True
                For j As Integer = 0 To dsMonHoc.Count - 1
                    If _tblTELVILIOMonHoc.Rows(i).Item("ID_mon").ToString = dsMonHoc(j).ID_mon.ToString Then
                        IsExist = False
                    End If
                Next

                If IsExist Then
                    _TELVILIOBoMon_CTDTChiTiet.ID_mon = _tblTELVILIOMonHoc.Rows(i).Item("ID_mon")
                    ' Ky_hieu and Ten_mon are assigned without an empty check. A DBNull there
                    ' ends the load and throws to the caller.
                    _TELVILIOBoMon_CTDTChiTiet.Ky_hieu = _tblTELVILIOMonHoc.Rows(i).Item("Ky_hieu")
                    _TELVILIOBoMon_CTDTChiTiet.Ten_mon = _tblTELVILIOMonHoc.Rows(i).Item("Ten_mon")
                    ' Numeric columns default to 0 and flag columns to False when empty, as in the
                    ' longer overload. Ky_thu again uses an explicit If with 0 for empty.
                    _TELVILIOBoMon_CTDTChiTiet.So_hoc_trinh = IIf(_tblTELVILIOMonHoc.Rows(i).Item("So_hoc_trinh").ToString = "", 0, _tblTELVILIOMonHoc.Rows(i).Item("So_hoc_trinh").ToString)
                    _TELVILIOBoMon_CTDTChiTiet.Kien_thuc = IIf(_tblTELVILIOMonHoc.Rows(i).Item("Kien_thuc").ToString = "", 0, _tblTELVILIOMonHoc.Rows(i).Item("Kien_thuc").ToString)

                    _TELVILIOBoMon_CTDTChiTiet.Mon_chuan_dau_ra = IIf(_tblTELVILIOMonHoc.Rows(i).Item("Mon_chuan_dau_ra").ToString = "", False, _tblTELVILIOMonHoc.Rows(i).Item("Mon_chuan_dau_ra").ToString)
                    _TELVILIOBoMon_CTDTChiTiet.Mon_tot_nghiep = IIf(_tblTELVILIOMonHoc.Rows(i).Item("Mon_tot_nghiep").ToString = "", False, _tblTELVILIOMonHoc.Rows(i).Item("Mon_tot_nghiep").ToString)
                    If _tblTELVILIOMonHoc.Rows(i).Item("Ky_thu").ToString <> "" Then
                        _TELVILIOBoMon_CTDTChiTiet.Ky_thu = _tblTELVILIOMonHoc.Rows(i).Item("Ky_thu")
                    Else
                        _TELVILIOBoMon_CTDTChiTiet.Ky_thu = 0
                    End If
                    _TELVILIOBoMon_CTDTChiTiet.Nhom_tu_chon = IIf(_tblTELVILIOMonHoc.Rows(i).Item("Nhom_tu_chon").ToString = "", 0, _tblTELVILIOMonHoc.Rows(i).Item("Nhom_tu_chon").ToString)
                    _TELVILIOBoMon_CTDTChiTiet.Khong_tinh_TBCHT = IIf(_tblTELVILIOMonHoc.Rows(i).Item("Khong_tinh_TBCHT").ToString = "", False, _tblTELVILIOMonHoc.Rows(i).Item("Khong_tinh_TBCHT").ToString)

                    dsMonHoc.Add(_TELVILIOBoMon_CTDTChiTiet)
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same skip-by-ID_mon append as the HienThi_TELVILIOMonHocTrongDiem loaders, but
    ''' ID_dt is a String here and is passed unchanged to the _ID_Dts query. Every column is
    ''' assigned directly with no empty-value default, and there is no Try block around the load.
    ''' </summary>
    Private Sub HienThi_TELVILIOMonHocTrongDiem_ID_Dts(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal ID_bm_chinh As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal ID_sv As String = "0", Optional ByVal ID_dt As String = "")
        Dim _ChuongTrinhDaoTao_DataAccess As New ChuongTrinhDaoTao_DataAccess
        Dim _tblTELVILIOMonHoc As DataTable
        Dim IsExist As Boolean = False
        _tblTELVILIOMonHoc = _ChuongTrinhDaoTao_DataAccess.HienThi_TELVILIOMonHocTrongDiem_ID_Dts(ID_dv, dsID_lop, ID_bm_chinh, Hoc_ky, Nam_hoc, ID_sv, ID_dt)
        For i As Integer = 0 To _tblTELVILIOMonHoc.Rows.Count - 1
            Dim _TELVILIOBoMon_CTDTChiTiet As New TELVILIOChuongTrinhDaoTaoChiTiet
            IsExist = True
            For j As Integer = 0 To dsMonHoc.Count - 1
                If _tblTELVILIOMonHoc.Rows(i).Item("ID_mon").ToString = dsMonHoc(j).ID_mon.ToString Then
                    IsExist = False
                End If
            Next

            If IsExist Then
                _TELVILIOBoMon_CTDTChiTiet.ID_mon = _tblTELVILIOMonHoc.Rows(i).Item("ID_mon")
                _TELVILIOBoMon_CTDTChiTiet.Ky_hieu = _tblTELVILIOMonHoc.Rows(i).Item("Ky_hieu")
                _TELVILIOBoMon_CTDTChiTiet.Ten_mon = _tblTELVILIOMonHoc.Rows(i).Item("Ten_mon")
                _TELVILIOBoMon_CTDTChiTiet.So_hoc_trinh = _tblTELVILIOMonHoc.Rows(i).Item("So_hoc_trinh")
                _TELVILIOBoMon_CTDTChiTiet.Ky_thu = _tblTELVILIOMonHoc.Rows(i).Item("Ky_thu")
                _TELVILIOBoMon_CTDTChiTiet.Nhom_tu_chon = _tblTELVILIOMonHoc.Rows(i).Item("Nhom_tu_chon")
                _TELVILIOBoMon_CTDTChiTiet.Khong_tinh_TBCHT = _tblTELVILIOMonHoc.Rows(i).Item("Khong_tinh_TBCHT")
                _TELVILIOBoMon_CTDTChiTiet.Mon_tot_nghiep = _tblTELVILIOMonHoc.Rows(i).Item("Mon_tot_nghiep")
                dsMonHoc.Add(_TELVILIOBoMon_CTDTChiTiet)
            End If

        Next

    End Sub
    ''' <summary>
    ''' Appends one TELVILIODiemQuyDoi to dsDiemQuyDoi per row. Each object holds the Tu_diem to
    ''' Den_diem range with its Xep_loai, Diem_chu, Tich_luy and Diem_so. Rows are kept in the order
    ''' the query returns them, and no overlap or ordering check is made on the ranges.
    ''' </summary>
    Private Sub HienThi_TELVILIODiemQuyDoi()
        Dim _Diem_DataAccess As New Diem_DataAccess
        Dim _TELVILIODiemQuyDoi As TELVILIODiemQuyDoi
        Dim _tblTELVILIODiemQuyDoi As DataTable
        _tblTELVILIODiemQuyDoi = _Diem_DataAccess.HienThi_TELVILIODiemQuyDoi
        For i As Integer = 0 To _tblTELVILIODiemQuyDoi.Rows.Count - 1
            _TELVILIODiemQuyDoi = New TELVILIODiemQuyDoi
            _TELVILIODiemQuyDoi.ID_xep_loai = _tblTELVILIODiemQuyDoi.Rows(i).Item("ID_xep_loai")
            _TELVILIODiemQuyDoi.Xep_loai = _tblTELVILIODiemQuyDoi.Rows(i).Item("Xep_loai")
            _TELVILIODiemQuyDoi.Diem_chu = _tblTELVILIODiemQuyDoi.Rows(i).Item("Diem_chu")
            _TELVILIODiemQuyDoi.Diem_chu = _tblTELVILIODiemQuyDoi.Rows(i).Item("Diem_chu")
            _TELVILIODiemQuyDoi.Tu_diem = _tblTELVILIODiemQuyDoi.Rows(i).Item("Tu_diem")
            _TELVILIODiemQuyDoi.Den_diem = _tblTELVILIODiemQuyDoi.Rows(i).Item("Den_diem")
            _TELVILIODiemQuyDoi.Tich_luy = _tblTELVILIODiemQuyDoi.Rows(i).Item("Tich_luy")
            _TELVILIODiemQuyDoi.Diem_so = _tblTELVILIODiemQuyDoi.Rows(i).Item("Diem_so")
            dsDiemQuyDoi.Add(_TELVILIODiemQuyDoi)
        Next
    End Sub

    ''' <summary>
    ''' Appends one TELVILIOXepLoaiHocTap per row to dsXepLoaiHocTap. Unlike the other range lists
    ''' in this file, both bounds are rounded before they are stored.
    ''' </summary>
    Private Sub HienThi_TELVILIOXepLoaiHocTap()
        Dim _Diem_DataAccess As New Diem_DataAccess
        Dim _TELVILIOXepLoaiHocTap As TELVILIOXepLoaiHocTap
        Dim _tblTELVILIOXepLoaiHocTap As DataTable
        _tblTELVILIOXepLoaiHocTap = _Diem_DataAccess.HienThi_TELVILIOXepLoaiHocTap
        For i As Integer = 0 To _tblTELVILIOXepLoaiHocTap.Rows.Count - 1
            _TELVILIOXepLoaiHocTap = New TELVILIOXepLoaiHocTap
            _TELVILIOXepLoaiHocTap.ID_xep_loai = _tblTELVILIOXepLoaiHocTap.Rows(i).Item("ID_xep_loai")
            ' Math.Round with a digit count rounds a midpoint to the even digit. For Decimal
            ' values, a bound of 2.345 is stored as 2.34 and 2.355 as 2.36. A value that sits
            ' exactly on a stored bound is therefore compared against the rounded number.
            _TELVILIOXepLoaiHocTap.Tu_diem = Math.Round(_tblTELVILIOXepLoaiHocTap.Rows(i).Item("Tu_diem"), 2)
            _TELVILIOXepLoaiHocTap.Den_diem = Math.Round(_tblTELVILIOXepLoaiHocTap.Rows(i).Item("Den_diem"), 2)
            _TELVILIOXepLoaiHocTap.Xep_loai = _tblTELVILIOXepLoaiHocTap.Rows(i).Item("Xep_loai")
            dsXepLoaiHocTap.Add(_TELVILIOXepLoaiHocTap)
        Next
    End Sub

    Private Sub HienThi_TELVILIOXepLoaiChungChi()
        Dim _Diem_DataAccess As New Diem_DataAccess
        Dim _TELVILIOXepLoaiChungChi As TELVILIOXepLoaiChungChi
        Dim _tblTELVILIOXepLoaiChungChi As DataTable
        _tblTELVILIOXepLoaiChungChi = _Diem_DataAccess.HienThi_TELVILIOXepLoaiChungChi
        For i As Integer = 0 To _tblTELVILIOXepLoaiChungChi.Rows.Count - 1
            _TELVILIOXepLoaiChungChi = New TELVILIOXepLoaiChungChi
            ' Reads the ID_xep_hang and Xep_hang columns into the ID_xep_loai and Xep_loai
            ' properties. A rename of either the columns or the properties must keep this cross
            ' mapping.
            _TELVILIOXepLoaiChungChi.ID_xep_loai = _tblTELVILIOXepLoaiChungChi.Rows(i).Item("ID_xep_hang")
            _TELVILIOXepLoaiChungChi.Tu_diem = _tblTELVILIOXepLoaiChungChi.Rows(i).Item("Tu_diem")
            _TELVILIOXepLoaiChungChi.Den_diem = _tblTELVILIOXepLoaiChungChi.Rows(i).Item("Den_diem")
            _TELVILIOXepLoaiChungChi.Xep_loai = _tblTELVILIOXepLoaiChungChi.Rows(i).Item("Xep_hang")
            dsXepLoaiChungChi.Add(_TELVILIOXepLoaiChungChi)
        Next
    End Sub

    ''' <summary>
    ''' Appends the Tu_diem to Den_diem bands and their Xep_hang into dsXepHangHocLuc, copied
    ''' exactly as returned with no rounding.
    ''' </summary>
    Private Sub HienThi_TELVILIOXepHangHocLuc()
        Dim _Diem_DataAccess As New Diem_DataAccess
        Dim _TELVILIOXepHangHocLuc As TELVILIOXepHangHocLuc
        Dim _tblTELVILIOXepHangHocLuc As DataTable
        _tblTELVILIOXepHangHocLuc = _Diem_DataAccess.HienThi_TELVILIOXepHangHocLuc
        For i As Integer = 0 To _tblTELVILIOXepHangHocLuc.Rows.Count - 1
            _TELVILIOXepHangHocLuc = New TELVILIOXepHangHocLuc
            _TELVILIOXepHangHocLuc.ID_xep_hang = _tblTELVILIOXepHangHocLuc.Rows(i).Item("ID_xep_hang")
            _TELVILIOXepHangHocLuc.Tu_diem = _tblTELVILIOXepHangHocLuc.Rows(i).Item("Tu_diem")
            _TELVILIOXepHangHocLuc.Den_diem = _tblTELVILIOXepHangHocLuc.Rows(i).Item("Den_diem")
            _TELVILIOXepHangHocLuc.Xep_hang = _tblTELVILIOXepHangHocLuc.Rows(i).Item("Xep_hang")
            dsXepHangHocLuc.Add(_TELVILIOXepHangHocLuc)
        Next
    End Sub

    ''' <summary>
    ''' These bands are ranges from Tu_tin_chi to Den_tin_chi, each mapped to a Nam_thu value,
    ''' rather than score ranges. They are appended to dsXepHangNamDaoTao in query order.
    ''' </summary>
    Private Sub HienThi_TELVILIOXepHangNamDaoTao()
        Dim _Diem_DataAccess As New Diem_DataAccess
        Dim _TELVILIOXepHangNamDaoTao As TELVILIOXepHangNamDaoTao
        Dim _tblTELVILIOXepHangNamDaoTao As DataTable
        _tblTELVILIOXepHangNamDaoTao = _Diem_DataAccess.HienThi_TELVILIOXepHangNamDaoTao
        For i As Integer = 0 To _tblTELVILIOXepHangNamDaoTao.Rows.Count - 1
            _TELVILIOXepHangNamDaoTao = New TELVILIOXepHangNamDaoTao
            _TELVILIOXepHangNamDaoTao.ID_xep_hang = _tblTELVILIOXepHangNamDaoTao.Rows(i).Item("ID_xep_hang")
            _TELVILIOXepHangNamDaoTao.Tu_tin_chi = _tblTELVILIOXepHangNamDaoTao.Rows(i).Item("Tu_tin_chi")
            _TELVILIOXepHangNamDaoTao.Den_tin_chi = _tblTELVILIOXepHangNamDaoTao.Rows(i).Item("Den_tin_chi")
            _TELVILIOXepHangNamDaoTao.Nam_thu = _tblTELVILIOXepHangNamDaoTao.Rows(i).Item("Nam_thu")
            dsXepHangNamDaoTao.Add(_TELVILIOXepHangNamDaoTao)
        Next
    End Sub

    ''' <summary>
    ''' Uses the same TELVILIOXepHangTotNghiep type as the next loader, but reads
    ''' HienThi_TELVILIOXepHangTotNghiep_He10 and fills dsXepHangTotNghiep10. The two band sets
    ''' therefore stay in separate lists even though their objects look alike.
    ''' </summary>
    Private Sub HienThi_TELVILIOXepHangTotNghiep_H10()
        Dim _Diem_DataAccess As New Diem_DataAccess
        Dim _TELVILIOXepHangTotNghiep As TELVILIOXepHangTotNghiep
        Dim _tblTELVILIOXepHangTotNghiep As DataTable
        _tblTELVILIOXepHangTotNghiep = _Diem_DataAccess.HienThi_TELVILIOXepHangTotNghiep_He10
        For i As Integer = 0 To _tblTELVILIOXepHangTotNghiep.Rows.Count - 1
            _TELVILIOXepHangTotNghiep = New TELVILIOXepHangTotNghiep
            _TELVILIOXepHangTotNghiep.ID_xep_hang = _tblTELVILIOXepHangTotNghiep.Rows(i).Item("ID_xep_hang")
            _TELVILIOXepHangTotNghiep.Tu_diem = _tblTELVILIOXepHangTotNghiep.Rows(i).Item("Tu_diem")
            _TELVILIOXepHangTotNghiep.Den_diem = _tblTELVILIOXepHangTotNghiep.Rows(i).Item("Den_diem")
            _TELVILIOXepHangTotNghiep.Xep_hang = _tblTELVILIOXepHangTotNghiep.Rows(i).Item("Xep_hang")
            dsXepHangTotNghiep10.Add(_TELVILIOXepHangTotNghiep)
        Next
    End Sub

    ''' <summary>
    ''' Counterpart of the loader above. It reads HienThi_TELVILIOXepHangTotNghiep and appends each
    ''' band to dsXepHangTotNghiep.
    ''' </summary>
    Private Sub HienThi_TELVILIOXepHangTotNghiep()
        Dim _Diem_DataAccess As New Diem_DataAccess
        Dim _TELVILIOXepHangTotNghiep As TELVILIOXepHangTotNghiep
        Dim _tblTELVILIOXepHangTotNghiep As DataTable
        _tblTELVILIOXepHangTotNghiep = _Diem_DataAccess.HienThi_TELVILIOXepHangTotNghiep
        For i As Integer = 0 To _tblTELVILIOXepHangTotNghiep.Rows.Count - 1
            _TELVILIOXepHangTotNghiep = New TELVILIOXepHangTotNghiep
            _TELVILIOXepHangTotNghiep.ID_xep_hang = _tblTELVILIOXepHangTotNghiep.Rows(i).Item("ID_xep_hang")
            _TELVILIOXepHangTotNghiep.Tu_diem = _tblTELVILIOXepHangTotNghiep.Rows(i).Item("Tu_diem")
            _TELVILIOXepHangTotNghiep.Den_diem = _tblTELVILIOXepHangTotNghiep.Rows(i).Item("Den_diem")
            _TELVILIOXepHangTotNghiep.Xep_hang = _tblTELVILIOXepHangTotNghiep.Rows(i).Item("Xep_hang")
            dsXepHangTotNghiep.Add(_TELVILIOXepHangTotNghiep)
        Next
    End Sub

#End Region

End Class
End Namespace
