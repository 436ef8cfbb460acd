' Builds the class's in-memory lists of grade components (dsThanhPhanDiem) and exam components
' (dsThanhPhanThi) for a subject, and marks which ones apply to given classes. Each method first
' fills its list with every component from the data layer, with default weights, groups and
' selection flags. It then queries the configuration stored for the unit, term, year, subject and
' classes. Where rows come back, it replaces the default selection with the configured components
' and copies their stored weights and groups. The number selected is kept in So_thanh_phan_chon or
' _So_thanh_phan_thi_chon, and the lists are appended to without being cleared first.
Namespace Bussines
Partial Public Class Diem_Bussines

#Region "Class variables"
#End Region

#Region "Class constructor/destructor"

#End Region

#Region "Protected function"

#End Region

#Region "Private function"
    ''' <summary>
    ''' Loads grade components for regular or credit classes. With Lop_tc set, the configuration
    ''' query uses ID_mon_tc and dsID_lop_tc, and ID_mon, dsID_lop and Ky_phu play no part;
    ''' otherwise the reverse holds.
    ''' </summary>
    Private Sub HienThi_TELVILIOThanhPhanMon(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal dsID_lop As String,
                                        ByVal Chon_mac_dinh_tp As Boolean, Optional ByVal Lop_tc As Boolean = False, Optional ByVal dsID_lop_tc As String = "", Optional ByVal ID_mon_tc As Integer = 0, Optional ByVal Ky_phu As Boolean = False)
        Dim _tb As DataTable
        Dim i, row_idx As Integer
        Dim clsDiem As New DataAccess.Diem_DataAccess
        ' The parameterless call returns the full master list of grade components, which becomes
        ' the index space that Tim_idx searches below.
        _tb = clsDiem.HienThi_TELVILIOThanhPhanMon
        For i = 0 To _tb.Rows.Count - 1
            Dim _TELVILIOThanhPhanDiem As New Objects.TELVILIOThanhPhanDiem
            With _TELVILIOThanhPhanDiem
                .ID_thanh_phan = _tb.Rows(i)("ID_thanh_phan")
                .STT = _tb.Rows(i)("STT")
                .Ky_hieu = _tb.Rows(i)("Ky_hieu")
                .Ten_thanh_phan = _tb.Rows(i)("Ten_thanh_phan")
                .Ty_le = _tb.Rows(i)("Ty_le")
                ' Default selection is copied only when Chon_mac_dinh_tp is set; otherwise Checked
                ' keeps the new object's initial value, which is what survives if no configuration
                ' rows are found.
                If Chon_mac_dinh_tp Then .Checked = _tb.Rows(i)("Chon_mac_dinh")
                .Chuyen_can = _tb.Rows(i)("Chuyen_can")
                .Nhom = _tb.Rows(i)("Nhom")
                .Ten_nhom = _tb.Rows(i)("Ten_nhom")
                .Ty_le_nhom = _tb.Rows(i)("Ty_le_nhom")
            End With
            dsThanhPhanDiem.Add(_TELVILIOThanhPhanDiem)
        Next

        If Lop_tc Then
            _tb = clsDiem.HienThi_TELVILIOThanhPhanMon_TinChi_New(ID_dv, Hoc_ky, Nam_hoc, ID_mon_tc, dsID_lop_tc)
        Else
            _tb = clsDiem.HienThi_TELVILIOThanhPhanMon(ID_dv, Hoc_ky, Nam_hoc, dsID_lop, ID_mon, Ky_phu)
        End If

        ' With no configured rows the defaults stand and So_thanh_phan_chon is left at whatever
        ' value it already had, not reset to zero.
        If _tb.Rows.Count > 0 Then
            ' Unchecking everything first ensures that only components present in the
            ' configuration end up selected.
            For i = 0 To dsThanhPhanDiem.Count - 1
                dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Checked = False
            Next

            So_thanh_phan_chon = 0
            Dim chuoi As String = ""
            For i = 0 To _tb.Rows.Count - 1
                ' Tim_idx maps the component ID to its position in dsThanhPhanDiem; a negative
                ' result means the configured component is not in the master list, so the row is
                ' skipped.
                row_idx = dsThanhPhanDiem.Tim_idx(_tb.Rows(i)("ID_thanh_phan"))
                If row_idx >= 0 Then
                    ' chuoi records indexes already applied, e.g. "3,12,". The leading comma makes
                    ' the match exact: probing index 2 looks for ",2," in ",3,12," and fails,
                    ' while index 12 finds ",12,". When several classes return the same component,
                    ' only its first row's values are used and it is counted once.
                    If ("," & chuoi).IndexOf("," & row_idx.ToString & ",") < 0 Then
                        chuoi &= row_idx.ToString & ","
                        dsThanhPhanDiem.TELVILIOThanhPhanDiem(row_idx).Ty_le = _tb.Rows(i)("Ty_le")
                        dsThanhPhanDiem.TELVILIOThanhPhanDiem(row_idx).Nhom = _tb.Rows(i)("Nhom")
                        dsThanhPhanDiem.TELVILIOThanhPhanDiem(row_idx).Ty_le_nhom = _tb.Rows(i)("Ty_le_nhom")
                        dsThanhPhanDiem.TELVILIOThanhPhanDiem(row_idx).Checked = True
                        So_thanh_phan_chon += 1
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Loads exam components the same way; Ky_dang_ky is passed to both configuration queries, and
    ''' ID_cong_thuc chooses which components form the list.
    ''' </summary>
    Private Sub HienThi_TELVILIOThanhPhanThi(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal dsID_lop As String, ByVal Chon_mac_dinh_tp As Boolean,
                                        Optional ByVal Lop_tc As Boolean = False, Optional ByVal dsID_lop_tc As String = "", Optional ByVal ID_mon_tc As Integer = 0, Optional ByVal Ky_dang_ky As Integer = 0,
                                        Optional ByVal ID_cong_thuc As Integer = 0)
        Dim _tb As DataTable
        Dim i, row_idx As Integer
        Dim clsThanhPhanThi As New DataAccess.Diem_DataAccess
        ' ID_cong_thuc 0 loads every exam component, otherwise only those belonging to that
        ' formula; both branches map the same columns and always take Checked from Chon_mac_dinh.
        If ID_cong_thuc = 0 Then
            _tb = clsThanhPhanThi.HienThi_TELVILIOThanhPhanThi
            For i = 0 To _tb.Rows.Count - 1
                Dim _TELVILIOThanhPhanThi As New Objects.TELVILIOThanhPhanThi
                With _TELVILIOThanhPhanThi
                    .ID_thanh_phan_thi = _tb.Rows(i)("ID_thanh_phan_thi")
                    .STT = _tb.Rows(i)("STT")
                    .Ky_hieu = _tb.Rows(i)("Ky_hieu")
                    .Ten_thanh_phan = _tb.Rows(i)("Ten_thanh_phan")
                    .Ty_le = _tb.Rows(i)("Ty_le")
                    .Checked = _tb.Rows(i)("Chon_mac_dinh")
                    .Chuyen_can = _tb.Rows(i)("Chuyen_can")
                    .Nhom = _tb.Rows(i)("Nhom")
                    .Ten_nhom = _tb.Rows(i)("Ten_nhom")
                    .Ty_le_nhom = _tb.Rows(i)("Ty_le_nhom")
                End With
                dsThanhPhanThi.Add(_TELVILIOThanhPhanThi)
            Next
        Else
            _tb = clsThanhPhanThi.HienThi_TELVILIOThanhPhanThi_TheoCongThuc(ID_cong_thuc)
            For i = 0 To _tb.Rows.Count - 1
                Dim _TELVILIOThanhPhanThi As New Objects.TELVILIOThanhPhanThi
                With _TELVILIOThanhPhanThi
                    .ID_thanh_phan_thi = _tb.Rows(i)("ID_thanh_phan_thi")
                    .STT = _tb.Rows(i)("STT")
                    .Ky_hieu = _tb.Rows(i)("Ky_hieu")
                    .Ten_thanh_phan = _tb.Rows(i)("Ten_thanh_phan")
                    .Ty_le = _tb.Rows(i)("Ty_le")
                    .Checked = _tb.Rows(i)("Chon_mac_dinh")
                    .Chuyen_can = _tb.Rows(i)("Chuyen_can")
                    .Nhom = _tb.Rows(i)("Nhom")
                    .Ten_nhom = _tb.Rows(i)("Ten_nhom")
                    .Ty_le_nhom = _tb.Rows(i)("Ty_le_nhom")
                End With
                dsThanhPhanThi.Add(_TELVILIOThanhPhanThi)
            Next
        End If

        If Lop_tc Then
            _tb = clsThanhPhanThi.HienThi_TELVILIOThanhPhanThi_TinChi_New(ID_dv, Hoc_ky, Nam_hoc, ID_mon_tc, dsID_lop_tc, Ky_dang_ky)
        Else
            _tb = clsThanhPhanThi.HienThi_TELVILIOThanhPhanThi(ID_dv, Hoc_ky, Nam_hoc, dsID_lop, ID_mon, Ky_dang_ky)
        End If

        If _tb.Rows.Count > 0 Then
            ' When a formula is given, configured rows change neither weights nor checks; the
            ' count is simply the list size, e.g. 4 entries give 4, whatever their Checked flags.
            If ID_cong_thuc > 0 Then
                _So_thanh_phan_thi_chon = 0
                For i = 0 To dsThanhPhanThi.Count - 1
                    _So_thanh_phan_thi_chon += 1
                Next
            Else
                For i = 0 To dsThanhPhanThi.Count - 1
                    dsThanhPhanThi.TELVILIOThanhPhanThi(i).Checked = False
                Next

                ' From here the logic matches the grade-component version, including the
                ' comma-delimited guard against applying one component twice.
                _So_thanh_phan_thi_chon = 0
                Dim chuoi As String = ""
                For i = 0 To _tb.Rows.Count - 1
                    row_idx = dsThanhPhanThi.Tim_idx(_tb.Rows(i)("ID_thanh_phan_thi"))
                    If row_idx >= 0 Then
                        If ("," & chuoi).IndexOf("," & row_idx.ToString & ",") < 0 Then
                            chuoi &= row_idx.ToString & ","
                            dsThanhPhanThi.TELVILIOThanhPhanThi(row_idx).Ty_le = _tb.Rows(i)("Ty_le")
                            dsThanhPhanThi.TELVILIOThanhPhanThi(row_idx).Nhom = _tb.Rows(i)("Nhom")
                            dsThanhPhanThi.TELVILIOThanhPhanThi(row_idx).Ty_le_nhom = _tb.Rows(i)("Ty_le_nhom")
                            dsThanhPhanThi.TELVILIOThanhPhanThi(row_idx).Checked = True
                            _So_thanh_phan_thi_chon += 1
                        End If
                    End If
                Next
            End If
        Else
            ' Without configuration, a formula's count is the whole list size, while the
            ' unrestricted list counts 0 even though some entries may be checked by default.
            If ID_cong_thuc > 0 Then
                _So_thanh_phan_thi_chon = dsThanhPhanThi.Count
            Else
                _So_thanh_phan_thi_chon = 0
            End If

        End If

    End Sub
    ''' <summary>
    ''' Variant for a single credit class ID_lop_tc. Defaults are always copied, and the override
    ''' also takes Ten_nhom from the configuration.
    ''' </summary>
    Private Sub HienThi_TELVILIOThanhPhanMonTinChi(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ID_mon_tc As Integer, ByVal ID_lop_tc As Integer)
        Dim _tb As DataTable
        Dim i, row_idx As Integer
        Dim clsDiem As New DataAccess.Diem_DataAccess
        _tb = clsDiem.HienThi_TELVILIOThanhPhanMon
        For i = 0 To _tb.Rows.Count - 1
            Dim _TELVILIOThanhPhanDiem As New Objects.TELVILIOThanhPhanDiem
            With _TELVILIOThanhPhanDiem
                .ID_thanh_phan = _tb.Rows(i)("ID_thanh_phan")
                .STT = _tb.Rows(i)("STT")
                .Ky_hieu = _tb.Rows(i)("Ky_hieu")
                .Ten_thanh_phan = _tb.Rows(i)("Ten_thanh_phan")
                .Ty_le = _tb.Rows(i)("Ty_le")
                .Checked = _tb.Rows(i)("Chon_mac_dinh")
                .Chuyen_can = _tb.Rows(i)("Chuyen_can")
                .Nhom = _tb.Rows(i)("Nhom")
                .Ten_nhom = _tb.Rows(i)("Ten_nhom")
                .Ty_le_nhom = _tb.Rows(i)("Ty_le_nhom")
            End With
            dsThanhPhanDiem.Add(_TELVILIOThanhPhanDiem)
        Next

        ' The configuration is looked up for one credit class, so no class list is involved.
        _tb = clsDiem.HienThi_TELVILIOThanhPhanMon_TinChi(ID_dv, Hoc_ky, Nam_hoc, ID_mon_tc, ID_lop_tc)
        If _tb.Rows.Count > 0 Then
            For i = 0 To dsThanhPhanDiem.Count - 1
                dsThanhPhanDiem.TELVILIOThanhPhanDiem(i).Checked = False
            Next

            So_thanh_phan_chon = 0
            ' There is no duplicate guard here: if a component appears in two rows, the later
            ' row's values win and So_thanh_phan_chon counts it twice.
            For i = 0 To _tb.Rows.Count - 1
                row_idx = dsThanhPhanDiem.Tim_idx(_tb.Rows(i)("ID_thanh_phan"))
                If row_idx >= 0 Then
                    dsThanhPhanDiem.TELVILIOThanhPhanDiem(row_idx).Ty_le = _tb.Rows(i)("Ty_le")
                    dsThanhPhanDiem.TELVILIOThanhPhanDiem(row_idx).Nhom = _tb.Rows(i)("Nhom")
                    dsThanhPhanDiem.TELVILIOThanhPhanDiem(row_idx).Ten_nhom = _tb.Rows(i)("Ten_nhom")
                    dsThanhPhanDiem.TELVILIOThanhPhanDiem(row_idx).Ty_le_nhom = _tb.Rows(i)("Ty_le_nhom")
                    dsThanhPhanDiem.TELVILIOThanhPhanDiem(row_idx).Checked = True
                    So_thanh_phan_chon += 1
                End If
            Next
        End If
    End Sub

#End Region

#Region "Public function"

#End Region

End Class
End Namespace
