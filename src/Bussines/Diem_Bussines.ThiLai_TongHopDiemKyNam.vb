' Builds re-exam and grade-summary data for students: it loads component definitions, marks and
' subjects into the shared lists dsThanhPhanDiem, arrDiem and dsMonHoc, then evaluates them. The
' NganhHoc2 loaders only append to those lists, and TongHopDiemThiLai_mon reads dsMonHoc, arrDiem
' and mdtDanhSachSinhVien, so the lists must be filled before it runs. Check_KhongDuocThi scores a
' single student's mark against the checked components in dsThanhPhanDiem. Most public methods
' create a new Diem_DataAccess per call and return its result unchanged. The last method builds a
' per-term report with counts and fractions for each academic classification.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Namespace Bussines
Partial Public Class Diem_Bussines
    ''' <summary>
    ''' Walks the checked components in dsThanhPhanDiem and looks up the student's mark for each one
    ''' in objDiem's own term and year, with the last lookup argument False. Non-attendance marks
    ''' are summed as Diem times Ty_le, and their weights are totalled. An attendance component only
    ''' counts if its mark is exactly 0, which flags the student.
    ''' </summary>
    Private Function Check_KhongDuocThi(ByVal objDiem As TELVILIODiem, Optional ByVal Lan_thi As Integer = 0) As Boolean
        Dim Rt As Boolean = False
        Dim ID_thanh_phan As Integer = 0
        Dim Idx_Diem_tp As Integer = 0
        Dim T_tong As Double = 0
        Dim Ty_le_tong As Integer = 0
        Dim Str_Tong As String = ""
        Dim Co_du_lieu As Boolean = False
        For i As Integer = 0 To dsThanhPhanDiem.Count - 1
            If dsThanhPhanDiem(i).Checked Then
                ID_thanh_phan = dsThanhPhanDiem(i).ID_thanh_phan
                ' A negative index means the student has no mark for this component in that term.
                ' Such a component adds no weight and does not count as data.
                Idx_Diem_tp = objDiem.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, objDiem.Hoc_ky, objDiem.Nam_hoc, False)

                If Idx_Diem_tp >= 0 Then
                    Co_du_lieu = True
                    ' Attendance components never enter the weighted average. Only a mark of
                    ' exactly 0 matters and sets Rt; any other attendance mark is ignored.
                    If dsThanhPhanDiem(i).Chuyen_can = False Then
                        T_tong = T_tong + objDiem.dsDiemThanhPhan(Idx_Diem_tp).Diem * objDiem.dsDiemThanhPhan(Idx_Diem_tp).Ty_le
                        Ty_le_tong = Ty_le_tong + objDiem.dsDiemThanhPhan(Idx_Diem_tp).Ty_le
                        If Str_Tong = "" Then
                            Str_Tong = objDiem.dsDiemThanhPhan(Idx_Diem_tp).Diem & "*" & objDiem.dsDiemThanhPhan(Idx_Diem_tp).Ty_le
                        Else
                            Str_Tong = Str_Tong & "+" & objDiem.dsDiemThanhPhan(Idx_Diem_tp).Diem & "*" & objDiem.dsDiemThanhPhan(Idx_Diem_tp).Ty_le
                        End If
                    ElseIf objDiem.dsDiemThanhPhan(Idx_Diem_tp).Diem = 0 Then
                        Rt = True
                    End If
                End If
            End If
        Next
        ' With no matching mark at all the result is False. If only attendance components have
        ' marks, Ty_le_tong stays 0, so 0 < 0 is False and Rt alone decides the result.
        If Co_du_lieu Then
            ' True when some checked component has data and either the weighted average
            ' T_tong / Ty_le_tong of the non-attendance components is below 4, or an attendance
            ' component scored 0. For example, Diem 3 at Ty_le 30 and Diem 3 at Ty_le 70 give
            ' 300 / 100 = 3, so the result is True.
            If T_tong < 4 * Ty_le_tong Or Rt Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns the distinct subjects for which at least one student in mdtDanhSachSinhVien meets
    ''' the status chosen by Trang_thai. The status can be a re-exam after the first sitting, a
    ''' retake, exam-barred (GhiChu_X), postponed (GhiChu_I) or GhiChu_R. A Trang_thai value
    ''' matching none of these constants returns the empty table with its columns only.
    ''' </summary>
    Private Function TongHopDiemThiLai_mon(ByVal Trang_thai As Integer) As DataTable
        Doc_thamso_hethong()
        Dim dt As New DataTable
        Dim dt_mon As New DataTable
        Dim Rows_dt As DataRow
        Dim Rows_dtmon As DataRow
        Dim ID_mon As Integer
        Dim Idx_SV As Integer
        ' Iterates a copy of the student table, so the shared mdtDanhSachSinhVien is only read
        ' here.
        dt = mdtDanhSachSinhVien.Copy
        dt_mon.Columns.Add("ID_mon", GetType(Integer))
        dt_mon.Columns.Add("Ten_mon", GetType(String))
        dt_mon.Columns.Add("Ky_hieu", GetType(String))
        dt_mon.Columns.Add("So_SV", GetType(Integer))
        dt_mon.Columns.Add("So_hoc_trinh", GetType(Integer))
        dt_mon.Columns.Add("Khong_tinh_TBCHT", GetType(Boolean))
        For Each Rows_dt In dt.Rows
            For j As Integer = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc(j), TELVILIOMonHoc).ID_mon
                ' Tim_idx pairs the student's ID_sv with the subject to find that student's mark
                ' object in arrDiem. A negative result means no mark exists, and that
                ' student–subject pair is skipped.
                Idx_SV = Tim_idx(Rows_dt("ID_sv"), ID_mon)
                If Idx_SV >= 0 Then
                    Dim objdiem As TELVILIODiem = CType(arrDiem(Idx_SV), TELVILIODiem)
                    Dim Diem_chu As String = objdiem.dsDiemThi.Diem_chu_max(0, "")
                    If Trang_thai = ConstTrang_thai_thilai.Tong_hop_diem_thi Then
                        ' Plain Or evaluates both sides. AndAlso means the certificate-subject
                        ' check only runs for subjects flagged Khong_tinh_TBCHT.
                        If objdiem.Thi_lai_SauLan1(objdiem.Hoc_ky, objdiem.Nam_hoc, 2, False) = True Or (dsMonHoc(j).Khong_tinh_TBCHT AndAlso objdiem.Thi_lai_monchungchi_SauLan1(objdiem.Hoc_ky, objdiem.Nam_hoc, 2, False)) Then
                            ' DataView.Find needs Sort set to the key column. It returns -1 when
                            ' the ID is absent, so each subject is added once even if many
                            ' students qualify. This check and sort are repeated identically in
                            ' every status branch.
                            dt_mon.DefaultView.Sort = "ID_mon"
                            If dt_mon.DefaultView.Find(ID_mon) < 0 Then
                                Rows_dtmon = dt_mon.NewRow
                                Rows_dtmon("ID_mon") = ID_mon
                                Rows_dtmon("Ky_hieu") = CType(dsMonHoc(j), TELVILIOMonHoc).Ky_hieu
                                Rows_dtmon("Ten_mon") = CType(dsMonHoc(j), TELVILIOMonHoc).Ten_mon
                                Rows_dtmon("So_hoc_trinh") = dsMonHoc(j).So_hoc_trinh
                                Rows_dtmon("Khong_tinh_TBCHT") = dsMonHoc(j).Khong_tinh_TBCHT
                                dt_mon.Rows.Add(Rows_dtmon)
                            End If
                        End If
                    ElseIf Trang_thai = ConstTrang_thai_thilai.Du_thi_lan_ke_tiep Then
                        ' Uses the shared So_lan_thi_lai setting rather than the mark's term. Here
                        ' And evaluates both calls, unlike the AndAlso in the branch above.
                        If objdiem.Hoc_lai(So_lan_thi_lai) = True Or (dsMonHoc(j).Khong_tinh_TBCHT = True And objdiem.Hoc_lai_monchungchi(So_lan_thi_lai) = True) Then
                            dt_mon.DefaultView.Sort = "ID_mon"
                            If dt_mon.DefaultView.Find(ID_mon) < 0 Then
                                Rows_dtmon = dt_mon.NewRow
                                Rows_dtmon("ID_mon") = ID_mon
                                Rows_dtmon("Ky_hieu") = CType(dsMonHoc(j), TELVILIOMonHoc).Ky_hieu
                                Rows_dtmon("Ten_mon") = CType(dsMonHoc(j), TELVILIOMonHoc).Ten_mon
                                Rows_dtmon("So_hoc_trinh") = dsMonHoc(j).So_hoc_trinh
                                Rows_dtmon("Khong_tinh_TBCHT") = dsMonHoc(j).Khong_tinh_TBCHT
                                dt_mon.Rows.Add(Rows_dtmon)
                            End If
                        End If
                    ElseIf Trang_thai = ConstTrang_thai_thilai.Cam_Thi Then
                        If objdiem.GhiChu_X(objdiem.Hoc_ky, objdiem.Nam_hoc) Then
                            dt_mon.DefaultView.Sort = "ID_mon"
                            If dt_mon.DefaultView.Find(ID_mon) < 0 Then
                                Rows_dtmon = dt_mon.NewRow
                                Rows_dtmon("ID_mon") = ID_mon
                                Rows_dtmon("Ky_hieu") = CType(dsMonHoc(j), TELVILIOMonHoc).Ky_hieu
                                Rows_dtmon("Ten_mon") = CType(dsMonHoc(j), TELVILIOMonHoc).Ten_mon
                                Rows_dtmon("So_hoc_trinh") = dsMonHoc(j).So_hoc_trinh
                                Rows_dtmon("Khong_tinh_TBCHT") = dsMonHoc(j).Khong_tinh_TBCHT
                                dt_mon.Rows.Add(Rows_dtmon)
                            End If
                        End If
                    ElseIf Trang_thai = ConstTrang_thai_thilai.Hoan_thi Then
                        If objdiem.GhiChu_I(objdiem.Hoc_ky, objdiem.Nam_hoc) Then
                            dt_mon.DefaultView.Sort = "ID_mon"
                            If dt_mon.DefaultView.Find(ID_mon) < 0 Then
                                Rows_dtmon = dt_mon.NewRow
                                Rows_dtmon("ID_mon") = ID_mon
                                Rows_dtmon("Ky_hieu") = CType(dsMonHoc(j), TELVILIOMonHoc).Ky_hieu
                                Rows_dtmon("Ten_mon") = CType(dsMonHoc(j), TELVILIOMonHoc).Ten_mon
                                Rows_dtmon("So_hoc_trinh") = dsMonHoc(j).So_hoc_trinh
                                Rows_dtmon("Khong_tinh_TBCHT") = dsMonHoc(j).Khong_tinh_TBCHT
                                dt_mon.Rows.Add(Rows_dtmon)
                            End If
                        End If
                    ElseIf Trang_thai = ConstTrang_thai_thilai.Threshold Then
                        If objdiem.GhiChu_R Then
                            dt_mon.DefaultView.Sort = "ID_mon"
                            If dt_mon.DefaultView.Find(ID_mon) < 0 Then
                                Rows_dtmon = dt_mon.NewRow
                                Rows_dtmon("ID_mon") = ID_mon
                                Rows_dtmon("Ky_hieu") = CType(dsMonHoc(j), TELVILIOMonHoc).Ky_hieu
                                Rows_dtmon("Ten_mon") = CType(dsMonHoc(j), TELVILIOMonHoc).Ten_mon
                                Rows_dtmon("So_hoc_trinh") = dsMonHoc(j).So_hoc_trinh
                                Rows_dtmon("Khong_tinh_TBCHT") = dsMonHoc(j).Khong_tinh_TBCHT
                                dt_mon.Rows.Add(Rows_dtmon)
                            End If
                        End If
                    End If
                End If
            Next
        Next
        ' Rows come back in the order subjects were first found, student by student. The sort only
        ' affects DefaultView, not the order of dt_mon.Rows.
        Return dt_mon
    End Function
    ''' <summary>
    ''' Summary list of re-exams for the given unit, class list, term and year, read straight from
    ''' the data layer.
    ''' </summary>
    Public Function TongHop_ThiLai(ByVal ID_dv As String, ByVal dsID_lop As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Dim objDiem As New Diem_DataAccess
        Return objDiem.HienThi_TELVILIOTongHopThiLai_DanhSach(ID_dv, dsID_lop, Hoc_ky, Nam_hoc)
    End Function
    ''' <summary>
    ''' First appends every component definition to dsThanhPhanDiem without clearing it. Then it
    ''' applies the subject-specific setup for this unit, term, year, programme and subject. If that
    ''' setup has rows, all components are unchecked, and only the listed ones are checked with
    ''' their weight replaced. If it has none, the Checked flags and So_thanh_phan_chon keep
    ''' whatever values they already had.
    ''' </summary>
    Private Sub HienThi_TELVILIOThanhPhanMon_NganhHoc2(ByVal ID_dv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal ID_dt As Integer)
        Dim objDiem As New Diem_DataAccess
        Dim dt As DataTable
        dt = objDiem.HienThi_TELVILIOThanhPhanMon
        Dim Idx As Integer
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim objTPD As New TELVILIOThanhPhanDiem
            objTPD.ID_thanh_phan = dt.Rows(i)("ID_thanh_phan")
            objTPD.STT = dt.Rows(i)("STT")
            objTPD.Ky_hieu = dt.Rows(i)("Ky_hieu")
            objTPD.Ten_thanh_phan = dt.Rows(i)("Ten_thanh_phan")
            objTPD.Ty_le = dt.Rows(i)("Ty_le")
            objTPD.Chuyen_can = dt.Rows(i)("Chuyen_can")
            dsThanhPhanDiem.Add(objTPD)
        Next
        dt = objDiem.HienThi_ThanhPhanMon_NganhHoc2(ID_dv, Hoc_ky, Nam_hoc, ID_dt, ID_mon)
        If dt.Rows.Count > 0 Then
            For i As Integer = 0 To dsThanhPhanDiem.Count - 1
                dsThanhPhanDiem(i).Checked = False
            Next
            So_thanh_phan_chon = 0
            For j As Integer = 0 To dt.Rows.Count - 1
                ' Component IDs in the setup that are not in dsThanhPhanDiem are ignored and do
                ' not increase So_thanh_phan_chon.
                Idx = dsThanhPhanDiem.Tim_idx(dt.Rows(j)("ID_thanh_phan"))
                If Idx >= 0 Then
                    dsThanhPhanDiem(Idx).Ty_le = dt.Rows(j)("Ty_le")
                    dsThanhPhanDiem(Idx).Checked = True
                    So_thanh_phan_chon += 1
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' The query returns one flat row per mark/component/exam combination, and the rows are grouped
    ''' into TELVILIODiem objects by ID_diem. Grouping relies on rows with the same ID_diem being
    ''' adjacent. For example, rows with ID_diem 5, 5, 7 give two objects: 5, holding both rows'
    ''' parts, and 7. Each object is appended to arrDiem.
    ''' </summary>
    Private Sub HienThi_Diem_NganhHoc2(ByVal ID_dv As String, ByVal ID_dt As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal ID_mon As Integer = 0)
        Dim objDiem As New Diem_DataAccess
        Dim dt As DataTable
        Dim ID_diem_old As Integer = 0
        Dim objD As New TELVILIODiem
        dt = objDiem.HienThi_Diem_TongHop_NganhHoc2(ID_dv, ID_dt, Hoc_ky, Nam_hoc, ID_mon)
        If dt.Rows.Count > 0 Then
            For i As Integer = 0 To dt.Rows.Count - 1
                ' ID_diem_old starts at 0, so the first row opens a new object. On each later
                ' change the finished object is pushed before the next is mapped.
                If ID_diem_old <> dt.Rows(i)("ID_diem") Then
                    If i > 0 Then
                        arrDiem.Add(objD)
                    End If
                    objD = New TELVILIODiem
                    objD = MappingDiem(dt.Rows(i))
                End If
                ' Prefixing "0" turns an empty or DBNull value into "0", so CInt gives 0 and the
                ' row is skipped. A real ID such as "12" becomes "012", which is still 12.
                If CInt("0" & dt.Rows(i)("ID_diem_tp").ToString) > 0 Then
                    Dim objDTP As New TELVILIODiemThanhPhan
                    objDTP = MappingDiemThanhPhan(dt.Rows(i))
                    ' The same component can appear on several joined rows, for example once per
                    ' exam row. The lookup by component, term, year and Ky_phu adds it only once;
                    ' exam marks below are deduplicated the same way.
                    If objD.dsDiemThanhPhan.Tim_idx(objDTP.ID_thanh_phan, objDTP.Hoc_ky_TP, objDTP.Nam_hoc_TP, objDTP.Ky_phu) = -1 Then
                        objD.dsDiemThanhPhan.Add(objDTP)
                    End If
                End If
                If CInt("0" & dt.Rows(i)("ID_diem_thi").ToString) > 0 Then
                    Dim objDTT As New TELVILIODiemThi
                    objDTT = MappingDiemThi(dt.Rows(i))
                    If objD.dsDiemThi.idx_diem_thi(objDTT.Hoc_ky_thi, objDTT.Nam_hoc_thi, objDTT.Lan_thi, objDTT.Ky_phu) = -1 Then
                        objD.dsDiemThi.Add(objDTT)
                    End If
                End If
                ID_diem_old = dt.Rows(i)("ID_diem")
            Next
            ' The loop only pushes an object when the next ID_diem differs, so the last group is
            ' appended here.
            If ID_diem_old > 0 Then
                arrDiem.Add(objD)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Appends subjects from the programme query to dsMonHoc, skipping any whose ID_mon, compared
    ''' as text, is already there. Duplicates within the same result are also skipped, because
    ''' earlier rows are already in dsMonHoc when later ones are checked.
    ''' </summary>
    Private Sub HienThi_TELVILIOMonHocTrongDiem_NganhHoc2(ByVal ID_dv As String, ByVal ID_bm_chinh As Integer, Optional ByVal Hoc_ky As Integer = 0, Optional ByVal Nam_hoc As String = "", Optional ByVal ID_dt As Integer = 0)
        Dim objChuongTrinhDaoTao As New ChuongTrinhDaoTao_DataAccess
        Dim dt As DataTable
        Dim Arr_idx As Boolean = False
        dt = objChuongTrinhDaoTao.HienThi_TELVILIOMonHocTrongDiem_NganhHoc2(ID_dv, ID_bm_chinh, Hoc_ky, Nam_hoc, ID_dt)
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim objCT As New TELVILIOChuongTrinhDaoTaoChiTiet
            Arr_idx = True
            For j As Integer = 0 To dsMonHoc.Count - 1
                If dt.Rows(i)("ID_mon").ToString = dsMonHoc(j).ID_mon.ToString Then
                    Arr_idx = False
                End If
            Next
            If Arr_idx Then
                objCT.ID_mon = dt.Rows(i)("ID_mon")
                objCT.Ky_hieu = dt.Rows(i)("Ky_hieu")
                objCT.Ten_mon = dt.Rows(i)("Ten_mon")
                objCT.So_hoc_trinh = dt.Rows(i)("So_hoc_trinh")
                objCT.Ky_thu = dt.Rows(i)("Ky_thu")
                objCT.Nhom_tu_chon = dt.Rows(i)("Nhom_tu_chon")
                objCT.Khong_tinh_TBCHT = dt.Rows(i)("Khong_tinh_TBCHT")
                dsMonHoc.Add(objCT)

            End If
        Next
    End Sub
    ''' <summary>
    ''' Length is measured before trimming, while the first character is taken after trimming. For
    ''' example, "B+" gives "B" and " A" (length 2) gives "A". "A" (length 1) and "8.5" (contains a
    ''' dot) both give "".
    ''' </summary>
    Public Function Cut_chuoi(ByVal Chuoi As String) As String
        If Chuoi.Length >= 2 And Chuoi.IndexOf(".") < 0 Then
            Return Left(Chuoi.Trim(), 1)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Forwards to the data layer to check whether the student has a credit-class registration for
    ''' the subject in the given exam term, year and Ky_phu.
    ''' </summary>
    Public Function KiemTraTonTai_DangKyLopTinChi_TheoMon_Ky(Hoc_ky_Thi As Integer, Nam_hoc_thi As String, ID_mon As Integer, ID_sv As String, Ky_phu As Boolean) As Boolean
        Dim objDiem As New Diem_DataAccess
        Return objDiem.KiemTraTonTai_DangKyLopTinChi_TheoMon_Ky(Hoc_ky_Thi, Nam_hoc_thi, ID_mon, ID_sv, Ky_phu)

    End Function
    Public Function HienThi_ChiTietBangDiemSinhVien(ByVal ID_dv As String, ID_sv As String, ByVal ID_dt As Integer) As DataTable
        Dim objDiem_DA As New Diem_DataAccess
        Return objDiem_DA.HienThi_ChiTietBangDiemSinhVien(ID_dv, ID_sv, ID_dt)
    End Function
    ''' <summary>
    ''' This and the following wrappers each create a fresh Diem_DataAccess and return its result.
    ''' Any exception is rethrown to the caller.
    ''' </summary>
    Public Function CheckExist_svDiemThi_ImportDulieu(ByVal ID_diem As Integer, ByVal Lan_thi As Integer, ByVal Hoc_ky_Thi As Integer, ByVal Nam_hoc_thi As String, ByVal Ky_phu As Boolean) As Integer
        Try
            Dim objDulieu As New Diem_DataAccess
            CheckExist_svDiemThi_ImportDulieu = objDulieu.CheckExist_DiemThi_ImportDulieu(ID_diem, Lan_thi, Hoc_ky_Thi, Nam_hoc_thi, Ky_phu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CheckExist_svDiemThanhPhan_ImportDulieu(ByVal ID_diem As Integer, ByVal ID_thanh_phan As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Boolean) As Integer
        Try
            Dim objDulieu As New Diem_DataAccess
            CheckExist_svDiemThanhPhan_ImportDulieu = objDulieu.CheckExist_DiemThanhPhan_ImportDulieu(ID_diem, ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_phu)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Ky_phu is an Integer here and in the term-summary insert and update, while other methods in
    ''' this class take it as a Boolean.
    ''' </summary>
    Public Function CheckExist_Mark_DiemKy(ByVal Ky_phu As Integer, ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
        Try
            Dim objDulieu As New Diem_DataAccess
            CheckExist_Mark_DiemKy = objDulieu.CheckExist_Mark_DiemKy(Ky_phu, ID_sv, Hoc_ky, Nam_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ThemMoi_TongHopDiemKy(ByVal Ky_phu As Integer, ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_KY1 As Double, ByVal TBCHT_KY_Max As Double) As Integer
        Try
            Dim objDulieu As New Diem_DataAccess
            ThemMoi_TongHopDiemKy = objDulieu.ThemMoi_TongHopDiemKy(Ky_phu, ID_sv, Hoc_ky, Nam_hoc, ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_TongHopDiemKy(ByVal Ky_phu As Integer, ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_KY1 As Double, ByVal TBCHT_KY_Max As Double) As Integer
        Try
            Dim objDulieu As New Diem_DataAccess
            CapNhat_TongHopDiemKy = objDulieu.CapNhat_TongHopDiemKy(Ky_phu, ID_sv, Hoc_ky, Nam_hoc, ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the matching rows as a DataTable rather than a count, unlike the term-level check
    ''' above.
    ''' </summary>
    Public Function CheckExist_Mark_DiemNam(ByVal ID_sv As String, ByVal Nam_hoc As String) As DataTable
        Try
            Dim objDulieu As New Diem_DataAccess
            CheckExist_Mark_DiemNam = objDulieu.CheckExist_Mark_DiemNam(ID_sv, Nam_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ThemMoi_TongHopDiemNam(ByVal ID_sv As String, ByVal Nam_hoc As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_KY1 As Double, ByVal TBCHT_KY_Max As Double) As Integer
        Try
            Dim objDulieu As New Diem_DataAccess
            ThemMoi_TongHopDiemNam = objDulieu.ThemMoi_TongHopDiemNam(ID_sv, Nam_hoc, ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_TongHopDiemNam(ByVal ID_sv As String, ByVal Nam_hoc As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_KY1 As Double, ByVal TBCHT_KY_Max As Double) As Integer
        Try
            Dim objDulieu As New Diem_DataAccess
            CapNhat_TongHopDiemNam = objDulieu.CapNhat_TongHopDiemNam(ID_sv, Nam_hoc, ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Stores the whole-course result, with only the classification and the TBCHT_TL average, for
    ''' one student.
    ''' </summary>
    Public Function ThemMoi_TongHopDiemToanKhoa(ByVal ID_sv As String, ByVal ID_xep_loai As Integer, ByVal TBCHT_TL As Double) As Integer
        Try
            Dim objDulieu As New Diem_DataAccess
            ThemMoi_TongHopDiemToanKhoa = objDulieu.ThemMoi_TongHopDiemToanKhoa(ID_sv, ID_xep_loai, TBCHT_TL)
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Builds one report row per term. Columns SL&lt;id&gt; and PT&lt;id&gt; are added for each
    ''' classification from HienThi_TELVILIOXepLoaiHocTap, so the column set follows that table.
    ''' </summary>
    Public Function HienThi_TELVILIOPhanLoaiKetQuaHocTap_KhoiLuongGiangDay(ByVal ID_he As Integer, ByVal Nam_hoc As String) As DataTable
        Dim objDulieu As New Diem_DataAccess
        Dim dt, dt_xep_loai, dt_kqht, dt_lt_LTC, dt_hp_LTC As DataTable
        ' Each returned row is one term of the year. It carries Hoc_ky, the Ky_phu flag and So_SV,
        ' which are used below.
        dt = objDulieu.HienThi_TELVILIOPhanLoaiKetQuaHocTap_KhoiLuongGiangDay(ID_he, Nam_hoc)
        dt.Columns.Add("TongSo_LopTinChi", GetType(String))
        dt.Columns.Add("TongSo_Tiet", GetType(String))
        dt.Columns.Add("TongSo_HocPhan", GetType(String))
        dt.Columns.Add("Hoc_ky_nam", GetType(String))
        dt_xep_loai = objDulieu.HienThi_TELVILIOXepLoaiHocTap()
        For i As Integer = 0 To dt_xep_loai.Rows.Count - 1
            dt.Columns.Add("SL" & dt_xep_loai.Rows(i)("ID_xep_loai").ToString, GetType(String))
            dt.Columns.Add("PT" & dt_xep_loai.Rows(i)("ID_xep_loai").ToString, GetType(Double))
        Next
        For j As Integer = 0 To dt.Rows.Count - 1
            ' Supplementary-term rows use the _KyPhu_ queries and are labelled "Kỳ phụ". Regular
            ' terms use the plain queries, and their label is the term number.
            If dt.Rows(j)("Ky_phu") Then
                dt_kqht = objDulieu.HienThi_TELVILIOPhanLoaiKetQuaHocTap_KQHT_KyPhu_(ID_he, Nam_hoc, dt.Rows(j)("Hoc_ky"))
                dt_lt_LTC = objDulieu.HienThi_TELVILIOPhanLoaiKetQuaHocTap_SoLopTinChi_KyPhu_(ID_he, Nam_hoc, dt.Rows(j)("Hoc_ky"))
                dt_hp_LTC = objDulieu.HienThi_TELVILIOPhanLoaiKetQuaHocTap_SoHocPhanTinChi_KyPhu_(ID_he, Nam_hoc, dt.Rows(j)("Hoc_ky"))
                dt.Rows(j)("Hoc_ky_nam") = "Kỳ phụ"
            Else
                dt_kqht = objDulieu.HienThi_TELVILIOPhanLoaiKetQuaHocTap_KQHT(ID_he, Nam_hoc, dt.Rows(j)("Hoc_ky"))
                dt_lt_LTC = objDulieu.HienThi_TELVILIOPhanLoaiKetQuaHocTap_SoLopTinChi(ID_he, Nam_hoc, dt.Rows(j)("Hoc_ky"))
                dt_hp_LTC = objDulieu.HienThi_TELVILIOPhanLoaiKetQuaHocTap_SoHocPhanTinChi(ID_he, Nam_hoc, dt.Rows(j)("Hoc_ky"))
                dt.Rows(j)("Hoc_ky_nam") = dt.Rows(j)("Hoc_ky")
            End If
            ' A missing count row from either query leaves 0 in the totals instead of DBNull.
            If dt_lt_LTC.Rows.Count > 0 Then
                dt.Rows(j)("TongSo_LopTinChi") = dt_lt_LTC.Rows(0)("So_lop")
            Else
                dt.Rows(j)("TongSo_LopTinChi") = 0
            End If
            If dt_hp_LTC.Rows.Count > 0 Then
                dt.Rows(j)("TongSo_Tiet") = dt_hp_LTC.Rows(0)("TongSo_Tiet")
                dt.Rows(j)("TongSo_HocPhan") = dt_hp_LTC.Rows(0)("So_HP")
            Else
                dt.Rows(j)("TongSo_Tiet") = 0
                dt.Rows(j)("TongSo_HocPhan") = 0
            End If
            'Đánh giá xếp loại
            For k As Integer = 0 To dt_xep_loai.Rows.Count - 1
                ' The filter is rebuilt for each classification, so the view shows only that
                ' classification's rows from dt_kqht.
                dt_kqht.DefaultView.RowFilter = "1=1"
                dt_kqht.DefaultView.RowFilter = "ID_xep_loai=" & dt_xep_loai.Rows(k)("ID_xep_loai")
                If dt_kqht.DefaultView.Count() <> 0 Then
                    If dt_kqht.DefaultView.Count > 0 Then
                        ' SL takes So_sv from the first matching row. PT is a fraction, not a
                        ' percentage: 12 of So_SV 48 gives 0.25. Both stay DBNull when the
                        ' classification has no row, and PT also stays DBNull when So_SV is 0.
                        dt.Rows(j)("SL" & dt_xep_loai.Rows(k)("ID_xep_loai").ToString) = dt_kqht.DefaultView(0)("So_sv")
                        If dt.Rows(j)("So_SV") > 0 Then
                            dt.Rows(j)("PT" & dt_xep_loai.Rows(k)("ID_xep_loai").ToString) = Math.Round(dt_kqht.DefaultView(0)("So_sv") / dt.Rows(j)("So_SV"), 4)
                        End If
                    End If
                End If
            Next
        Next
        Return dt
    End Function
End Class
End Namespace
