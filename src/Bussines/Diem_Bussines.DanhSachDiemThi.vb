' Builds the score sheets a course's exam screens display, one DataTable per call. Each function
' copies the shared student list in mdtDanhSachSinhVien and adds score columns to the copy. For
' each row it looks up the student's record in arrDiem through Tim_idx(ID_sv, ID_mon), then fills
' component scores from dsThanhPhanDiem, the exam score for a given attempt, the letter grade, the
' course average, the note and the lock flag. Doc_tham_so_he_thong is called before any row is
' filled, ahead of every rounding by Lam_tron_TBCMH. DanhSachDiemThiLan1 also sets the class's
' dtNhom group table and adds group averages and class totals, which the other two functions skip.
Imports TELVILIO.Objects
Imports TELVILIO.DBManager
Imports TELVILIO.HeThong
Imports TELVILIO.NguoiSuDung
Imports TELVILIO.DanhMuc
Imports TELVILIO.MonHoc

Namespace Bussines
    Partial Public Class Diem_Bussines

        ''' <summary>
        ''' Danh sách diểm thi của môn học
        ''' </summary>
        ''' <param name="ID_mon">ID môn thi</param>
        ''' <param name="Hoc_ky">Học kỳ</param>
        ''' <param name="Nam_hoc">Năm học</param>
        ''' <param name="Ky_phu">Kỳ phụ</param>
        ''' <param name="Hoi_phach">Lấy nhanh điểm trước khi hỏi phách</param>
        Public Function DanhSachDiemThiLan1(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Boolean, Optional ByVal Hoi_phach As Boolean = False) As DataTable
            ' Builds the first-attempt sheet for the given term, year and Ky_phu flag. It works on
            ' a copy, so the rows and columns it adds never reach mdtDanhSachSinhVien. The result
            ' has one column per checked component, three numeric columns per component group,
            ' score and status columns, and class totals stored on the last row.
            Dim ndtTemp As DataTable = mdtDanhSachSinhVien.Copy
            Dim drData As DataRow
            Dim idx_diem As Integer = -1
            Dim idx_diem_thanh_phan As Integer = -1
            Dim ID_thanh_phan As Integer
            Dim Diem_thanh_phan As Double
            ' Tim_idx with only the course id yields a negative value when the course is not
            ' found. In that case the component block below is skipped for every student.
            Dim idx_mon As Integer = Tim_idx(ID_mon)
            Dim Diem_thi As Double = -1
            Dim Tong_SV_Du_DKDT As Integer = 0
            Dim Tong_SV_KoDu_DKDT As Integer = 0
            Dim Tong_SV_VangThi_CoPhep As Integer = 0
            Dim Tong_SV_VangThi_KoPhep As Integer = 0
            Dim Tong_SV_X As Integer
            Dim Tong_SV As Integer = 0
            Dim Tong_SV_Dat As Integer = 0
            Dim Tong_SV_KhongDat As Integer = 0
            ' Holds one row per distinct positive group number among the checked components. The
            ' row keeps the group's summed weight (Tong_ty_le_nhom) and its group weight
            ' (Ty_le_nhom).
            Dim ndtNhom As New DataTable
            ndtNhom.Columns.Add("Nhom", GetType(Integer))
            ndtNhom.Columns.Add("Ten_nhom", GetType(String))
            ndtNhom.Columns.Add("Tong_ty_le_nhom", GetType(Integer))
            ndtNhom.Columns.Add("Ty_le_nhom", GetType(Integer))
            Dim dvNhom As DataView = ndtNhom.DefaultView

            Dim dmuc As New DanhMuc_Bussines
            ' Unchecked components get no column and are never read by the loops below.
            For i As Integer = 0 To dsThanhPhanDiem.Count - 1
                If dsThanhPhanDiem(i).Checked Then
                    ndtTemp.Columns.Add(dsThanhPhanDiem(i).Ky_hieu)
                    ' A component a student has no score for shows as an empty string, not as
                    ' zero.
                    ndtTemp.Columns.Item(dsThanhPhanDiem(i).Ky_hieu).DefaultValue = ""
                    ' The filter leaves at most one row, because a group number is added only when
                    ' it is not already present.
                    dvNhom.RowFilter = "Nhom=" & dsThanhPhanDiem(i).Nhom.ToString
                    ' A group seen again adds this component's Ty_le to its total, and the group's
                    ' Ty_le_nhom is overwritten by the last component read. For example,
                    ' components A (group 1, weight 30) and B (group 1, weight 70) give one row
                    ' with total 100.
                    If dvNhom.Count = 1 Then
                        dvNhom(0).Item("Ty_le_nhom") = dsThanhPhanDiem(i).Ty_le_nhom
                        dvNhom(0).Item("Tong_ty_le_nhom") = dvNhom(0).Item("Tong_ty_le_nhom") + dsThanhPhanDiem(i).Ty_le
                    ElseIf (dsThanhPhanDiem(i).Nhom > 0) Then
                        Dim drNhom As DataRow = ndtNhom.NewRow()
                        drNhom("Nhom") = dsThanhPhanDiem(i).Nhom
                        drNhom("Ten_nhom") = dsThanhPhanDiem(i).Ten_nhom
                        drNhom("Tong_ty_le_nhom") = dsThanhPhanDiem(i).Ty_le
                        drNhom("Ty_le_nhom") = dsThanhPhanDiem(i).Ty_le_nhom
                        ndtNhom.Rows.Add(drNhom)
                        ndtNhom.AcceptChanges()
                    End If
                End If
            Next
            ' Stores the group table in the class field dtNhom. dvNhom stays a view over this same
            ' table, and the rows below reuse it.
            dtNhom = ndtNhom
            For i As Integer = 0 To dtNhom.Rows.Count - 1
                ' Each group n gets three columns: Nhom{n} for the group average, ZNhom{n} for the
                ' weighted sum of scores found, and ZTy_le_nhom{n} for the sum of their weights.
                ' Group 2, for example, gives Nhom2, ZNhom2 and ZTy_le_nhom2.
                ndtTemp.Columns.Add("Nhom" & dtNhom.Rows(i).Item("Nhom").ToString, GetType(Double))
                ' The loops below still treat an empty or DBNull cell in these columns as 0, so
                ' they do not rely on these defaults.
                ndtTemp.Columns.Item("Nhom" & dtNhom.Rows(i).Item("Nhom").ToString).DefaultValue = 0
                ndtTemp.Columns.Add("ZNhom" & dtNhom.Rows(i).Item("Nhom").ToString, GetType(Double))
                ndtTemp.Columns.Item("ZNhom" & dtNhom.Rows(i).Item("Nhom").ToString).DefaultValue = 0
                ndtTemp.Columns.Add("ZTy_le_nhom" & dtNhom.Rows(i).Item("Nhom").ToString, GetType(Double))
                ndtTemp.Columns.Item("ZTy_le_nhom" & dtNhom.Rows(i).Item("Nhom").ToString).DefaultValue = 0
            Next
            ndtTemp.Columns.Add("STT")
            ndtTemp.Columns.Add("idx_diem")
            ndtTemp.Columns.Add("idx_diem_thi")
            ndtTemp.Columns.Add("ID_diem")
            ' Diem_thi, TBCMH and TBCBP are strings so that whole numbers can later be shown as
            ' "7.0".
            ndtTemp.Columns.Add("Diem_thi", System.Type.GetType("System.String"))
            ndtTemp.Columns.Add("Diem_chu")
            ndtTemp.Columns.Add("Diem_so", System.Type.GetType("System.Double"))
            ndtTemp.Columns.Add("DiemCC", System.Type.GetType("System.Double"))
            ndtTemp.Columns.Add("TBCBP", System.Type.GetType("System.String"))
            ndtTemp.Columns.Add("TBCMH", System.Type.GetType("System.String"))
            ndtTemp.Columns.Add("imgLock")
            ndtTemp.Columns.Add("Locked")
            ndtTemp.Columns.Add("Ghi_chu")
            ' The total columns stay empty on every row except the last one, which is filled after
            ' the loop.
            ndtTemp.Columns.Add("Tong_SV_Du_DKDT")
            ndtTemp.Columns.Add("Tong_SV_KoDu_DKDT")
            ndtTemp.Columns.Add("Tong_SV_VangThi_CoPhep")
            ndtTemp.Columns.Add("Tong_SV_VangThi_KoPhep")
            ndtTemp.Columns.Add("Tong_SV")
            ndtTemp.Columns.Add("Tong_SV_Dat")
            ndtTemp.Columns.Add("Tong_SV_KhongDat")
            ndtTemp.Columns.Add("Tong_SV_X")

            ' The candidate number and paper code end up here. They stay empty when Hoi_phach is
            ' set or the student has no score record.
            ndtTemp.Columns.Add("So_phach1", System.Type.GetType("System.String"))
            ndtTemp.Columns.Add("So_bao_danh1", System.Type.GetType("System.String"))
            ndtTemp.Columns.Add("Hoc_ky")
            ndtTemp.Columns.Add("Nam_hoc")
            Doc_tham_so_he_thong()
            For Each drData In ndtTemp.Rows
                If drData.Item("ID_sv") = 10222 Then drData.Item("ID_sv") = 10222
                ' A negative index means the student has no score record for this course. The row
                ' then keeps blank grade, number and code, but it still adds to Tong_SV, and so
                ' also to Tong_SV_Dat.
                idx_diem = Tim_idx(drData.Item("ID_sv"), ID_mon)
                ' Each row starts unlocked with both indexes at -1. These values remain for
                ' students without a record.
                drData.Item("Locked") = 0
                drData.Item("idx_diem") = -1
                drData.Item("idx_diem_thi") = -1
                Dim So_bao_danh As String = ""
                Dim So_phach As String = ""
                Dim cc As Boolean = False
                If idx_diem < 0 Then
                    drData.Item("Diem_chu") = ""
                    drData.Item("So_bao_danh1") = ""
                    drData.Item("So_phach1") = ""
                Else
                    Dim DiemSV As TELVILIODiem = arrDiem.Item(idx_diem)
                    If DiemSV.ID_sv = 14037 And DiemSV.ID_mon = 392 Then
                        DiemSV.ID_sv = "14037"
                    End If
                    ' With Hoi_phach set, the number and paper-code lookup is skipped to return
                    ' scores faster. Both fields then stay empty strings.
                    If Not (Hoi_phach) Then
                        HienThi_SoBaoDanh_SoPhach(DiemSV.ID_sv, DiemSV.ID_mon, 1, Hoc_ky, Nam_hoc, So_bao_danh, So_phach)
                    End If
                    drData.Item("idx_diem") = idx_diem
                    drData.Item("ID_diem") = DiemSV.ID_diem
                    '*****************Xây dựng điểm theo thành phần của sinh viên tại từng học kỳ**************************************
                    If idx_mon >= 0 Then
                        For Cot As Integer = 0 To dsThanhPhanDiem.Count - 1
                            If dsThanhPhanDiem(Cot).Checked Then
                                ' The filter finds this component's group row. Nhom remains 0 for
                                ' components with no positive group, and such components skip all
                                ' group arithmetic.
                                dvNhom.RowFilter = "Nhom=" & dsThanhPhanDiem(Cot).Nhom.ToString
                                Dim Nhom As Integer = 0
                                If dvNhom.Count > 0 Then Nhom = dvNhom(0).Item("Nhom")
                                ID_thanh_phan = dsThanhPhanDiem(Cot).ID_thanh_phan
                                ' The component score is matched by component id, term, year and
                                ' Ky_phu. A negative result means the student has no score for it.
                                idx_diem_thanh_phan = DiemSV.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_phu)
                                If idx_diem_thanh_phan >= 0 Then
                                    Diem_thanh_phan = DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_diem_thanh_phan).Diem
                                    ' The displayed value is rounded, while the unrounded score
                                    ' feeds the group sum below.
                                    drData.Item(dsThanhPhanDiem(Cot).Ky_hieu) = Math.Round(Diem_thanh_phan, Lam_tron_TBCMH)
                                    ' An attendance component with a score of exactly 0 sets the
                                    ' "K" note written later. That note replaces the stored one.
                                    If dsThanhPhanDiem(Cot).Chuyen_can AndAlso Diem_thanh_phan = 0 Then cc = True
                                    If Nhom > 0 Then
                                        ' Adds score times weight to the group sum and the weight
                                        ' to the group's weight sum. A student with A=6 (weight
                                        ' 30) and B=8 (weight 70) reaches ZNhom1=740 and
                                        ' ZTy_le_nhom1=100.
                                        drData.Item("ZNhom" & Nhom.ToString) = IIf(drData.Item("ZNhom" & Nhom.ToString).ToString = "", 0, drData.Item("ZNhom" & Nhom.ToString)) + Diem_thanh_phan * dsThanhPhanDiem(Cot).Ty_le
                                        drData.Item("ZTy_le_nhom" & Nhom.ToString) = IIf(drData.Item("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, drData.Item("ZTy_le_nhom" & Nhom.ToString)) + dsThanhPhanDiem(Cot).Ty_le
                                    End If
                                ElseIf Nhom > 0 Then
                                    ' A missing score adds nothing. These lines only turn an empty
                                    ' cell into 0, so the missing component's weight stays out of
                                    ' the divisor.
                                    drData.Item("ZNhom" & Nhom.ToString) = IIf(drData.Item("ZNhom" & Nhom.ToString).ToString = "", 0, drData.Item("ZNhom" & Nhom.ToString))
                                    drData.Item("ZTy_le_nhom" & Nhom.ToString) = IIf(drData.Item("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, drData.Item("ZTy_le_nhom" & Nhom.ToString))
                                End If
                                ' The average is recomputed after each component and kept only
                                ' when some weight was found. A group where the student has no
                                ' scores keeps its default.
                                If dvNhom.Count > 0 AndAlso IIf(drData.Item("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, drData.Item("ZTy_le_nhom" & Nhom.ToString)) > 0 Then
                                    ' Group average = weighted sum / weights found, rounded to one
                                    ' decimal. Math.Round rounds halves to even, so the tiny
                                    ' offset pushes exact halves up: 6.25 becomes 6.3, not 6.2. In
                                    ' the example, the average is 6.0 after A and 7.4 after B. If
                                    ' B is missing, it stays 6.0.
                                    drData.Item("Nhom" & dvNhom(0).Item("Nhom").ToString) = Math.Round(drData.Item("ZNhom" & dvNhom(0).Item("Nhom").ToString) / IIf(drData.Item("ZTy_le_nhom" & Nhom.ToString).ToString = "", 0, drData.Item("ZTy_le_nhom" & Nhom.ToString)) + 0.000001, 1)
                                End If
                            End If
                        Next
                    End If
                    ' Clears the component filter so dvNhom exposes every group again before
                    ' Tinh_TBCBP receives it.
                    dvNhom.RowFilter = "1=1"
                    '*****************************************************************************************************
                    Diem_thi = DiemSV.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, 1, Ky_phu)
                    drData.Item("idx_diem_thi") = DiemSV.dsDiemThi.idx_diem_thi(Hoc_ky, Nam_hoc, 1, Ky_phu)
                    drData.Item("Hoc_ky") = DiemSV.Hoc_ky
                    drData.Item("Nam_hoc") = DiemSV.Nam_hoc
                    If Diem_thi >= 0 Then
                        ' The same small offset makes exact halves round up at the Lam_tron_TBCMH
                        ' precision.
                        drData.Item("Diem_thi") = Math.Round(Diem_thi + 0.0000001, Lam_tron_TBCMH)
                    Else
                        drData.Item("Diem_thi") = DBNull.Value
                    End If
                    drData.Item("ID_diem") = DiemSV.ID_diem
                    drData.Item("Diem_chu") = DiemSV.dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu)
                    ' This is the raw number. It is replaced by the rounded one only when a course
                    ' average of 0 or more exists.
                    drData.Item("Diem_so") = DiemSV.dsDiemThi.Diem_so_lan(1, Hoc_ky, Nam_hoc, Ky_phu)
                    If DiemSV.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, Ky_phu) >= 0 Then
                        drData.Item("TBCMH") = Math.Round(DiemSV.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, Ky_phu), Lam_tron_TBCMH)
                        drData.Item("Diem_so") = Math.Round(DiemSV.dsDiemThi.Diem_so_lan(1, Hoc_ky, Nam_hoc, Ky_phu), Lam_tron_TBCMH)
                    End If

                    ' Tinh_TBCBP uses the same checked components, the student's component scores
                    ' and the group view. A negative result leaves TBCBP empty.
                    Dim dTBCBP As Double = Tinh_TBCBP(Hoc_ky, Nam_hoc, dsThanhPhanDiem, DiemSV.dsDiemThanhPhan, dvNhom, Ky_phu)
                    If dTBCBP >= 0 Then drData.Item("TBCBP") = dTBCBP
                    ' The zero-attendance override affects only the displayed note. The counters
                    ' below still read the stored attempt-1 note.
                    If cc Then
                        drData.Item("Ghi_chu") = "K"
                    Else
                        drData.Item("Ghi_chu") = DiemSV.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu)
                    End If
                    drData.Item("Locked") = DiemSV.dsDiemThi.Diem_thi_lan_Locked(1, Hoc_ky, Nam_hoc, Ky_phu)

                    ' Only the letters F and F+ count as failing, and rows without a grade count
                    ' toward Tong_SV_Dat.
                    If drData.Item("Diem_chu").ToString = "F" Or drData.Item("Diem_chu").ToString = "F+" Then
                        Tong_SV_KhongDat = Tong_SV_KhongDat + 1
                    End If
                    ' Any stored note other than K, P or V, including X or an empty note, counts
                    ' as eligible for the exam. All comparisons ignore case.
                    If Not (DiemSV.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu).ToUpper = "K" Or DiemSV.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu).ToUpper = "P" Or DiemSV.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu).ToUpper = "V") Then
                        Tong_SV_Du_DKDT = Tong_SV_Du_DKDT + 1
                    End If
                    If DiemSV.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu).ToUpper = "K" Then
                        Tong_SV_KoDu_DKDT = Tong_SV_KoDu_DKDT + 1
                    End If
                    If DiemSV.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu).ToUpper = "P" Then
                        Tong_SV_VangThi_CoPhep = Tong_SV_VangThi_CoPhep + 1
                    End If
                    If DiemSV.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu).ToUpper = "V" Then
                        Tong_SV_VangThi_KoPhep = Tong_SV_VangThi_KoPhep + 1
                    End If
                    If DiemSV.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu).ToUpper = "X" Then
                        Tong_SV_X = Tong_SV_X + 1
                    End If
                    ' Pads a one-character numeric result with ".0", so "7" shows as "7.0". Longer
                    ' values such as "10" or "6.5" stay as they are. The same rule is applied to
                    ' TBCMH and TBCBP below.
                    If drData.Item("Diem_thi").ToString.Trim <> "" Then
                        If IsNumeric(drData.Item("Diem_thi")) Then
                            If Len(drData.Item("Diem_thi").ToString) = 1 Then
                                drData.Item("Diem_thi") = drData.Item("Diem_thi") & ".0"
                            End If
                        End If
                    End If
                    If drData.Item("TBCMH").ToString.Trim <> "" Then
                        If IsNumeric(drData.Item("TBCMH")) Then
                            If Len(drData.Item("TBCMH").ToString) = 1 Then
                                drData.Item("TBCMH") = drData.Item("TBCMH") & ".0"
                            End If
                        End If
                    End If
                    If drData.Item("TBCBP").ToString.Trim <> "" Then
                        If IsNumeric(drData.Item("TBCBP")) Then
                            If Len(drData.Item("TBCBP").ToString) = 1 Then
                                drData.Item("TBCBP") = drData.Item("TBCBP") & ".0"
                            End If
                        End If
                    End If
                    drData.Item("So_bao_danh1") = So_bao_danh
                    drData.Item("So_phach1") = So_phach
                End If
            Next
            ' Totals are written only to the last row, which stays the last row because nothing
            ' reorders the table. An empty list gets no totals.
            If ndtTemp.Rows.Count > 0 Then
                Tong_SV = ndtTemp.Rows.Count
                ' Passing equals all rows minus F/F+ rows. For example, 40 rows with 5 failing
                ' give Tong_SV_Dat=35.
                Tong_SV_Dat = Tong_SV - Tong_SV_KhongDat
                ndtTemp.Rows(ndtTemp.Rows.Count - 1).Item("Tong_SV_Du_DKDT") = Tong_SV_Du_DKDT
                ndtTemp.Rows(ndtTemp.Rows.Count - 1).Item("Tong_SV_KoDu_DKDT") = Tong_SV_KoDu_DKDT
                ndtTemp.Rows(ndtTemp.Rows.Count - 1).Item("Tong_SV_VangThi_CoPhep") = Tong_SV_VangThi_CoPhep
                ndtTemp.Rows(ndtTemp.Rows.Count - 1).Item("Tong_SV_VangThi_KoPhep") = Tong_SV_VangThi_KoPhep
                ndtTemp.Rows(ndtTemp.Rows.Count - 1).Item("Tong_SV") = Tong_SV
                ndtTemp.Rows(ndtTemp.Rows.Count - 1).Item("Tong_SV_Dat") = Tong_SV_Dat
                ndtTemp.Rows(ndtTemp.Rows.Count - 1).Item("Tong_SV_KhongDat") = Tong_SV_KhongDat
                ndtTemp.Rows(ndtTemp.Rows.Count - 1).Item("Tong_SV_X") = Tong_SV_X
            End If
            ' Numbers the rows from 1 in their current order, after all other filling.
            For i As Integer = 0 To ndtTemp.Rows.Count - 1
                ndtTemp.Rows(i).Item("STT") = i + 1
            Next
            Return ndtTemp
        End Function
        ''' <summary>
        ''' Danh sách điểm thi cải thiện của môn học
        ''' </summary>
        Public Function DanhSachDiemThiCaiThien(ByVal ID_mon As Integer, ByVal Ky_phu As Boolean) As DataTable
            ' Builds the improvement sheet (attempt 2). Unlike the first-attempt sheet, the term
            ' and year come from each student's own score record rather than from parameters. It
            ' adds no group columns and no row numbering, and it sets only four totals. Diem_thi
            ' and TBCMH are Double columns, so no ".0" padding applies.
            Dim ndtTemp As DataTable = mdtDanhSachSinhVien.Copy
            Dim drData As DataRow
            Dim idx_diem As Integer = -1
            Dim idx_diem_thanh_phan As Integer = -1
            Dim ID_thanh_phan As Integer
            Dim Diem_thanh_phan As Double
            Dim idx_mon As Integer = Tim_idx(ID_mon)
            Dim Diem_thi As Double = -1
            Dim Tong_SV_Du_DKDT As Integer = 0
            Dim Tong_SV_KoDu_DKDT As Integer = 0
            Dim Tong_SV_VangThi_CoPhep As Integer = 0
            Dim Tong_SV_VangThi_KoPhep As Integer = 0

            For i As Integer = 0 To dsThanhPhanDiem.Count - 1
                If dsThanhPhanDiem(i).Checked Then
                    ' Component columns here have no empty-string default, so missing scores stay
                    ' DBNull.
                    ndtTemp.Columns.Add(dsThanhPhanDiem(i).Ky_hieu)
                End If
            Next
            ndtTemp.Columns.Add("idx_diem")
            ndtTemp.Columns.Add("idx_diem_thi")
            ndtTemp.Columns.Add("ID_diem")
            ndtTemp.Columns.Add("Diem_thi", System.Type.GetType("System.Double"))
            ndtTemp.Columns.Add("Diem_chu")
            ndtTemp.Columns.Add("TBCMH", System.Type.GetType("System.Double"))
            ndtTemp.Columns.Add("imgLock")
            ndtTemp.Columns.Add("Locked")
            ndtTemp.Columns.Add("Ghi_chu")
            ndtTemp.Columns.Add("Tong_SV_Du_DKDT")
            ndtTemp.Columns.Add("Tong_SV_KoDu_DKDT")
            ndtTemp.Columns.Add("Tong_SV_VangThi_CoPhep")
            ndtTemp.Columns.Add("Tong_SV_VangThi_KoPhep")

            ndtTemp.Columns.Add("Hoc_ky")
            ndtTemp.Columns.Add("Nam_hoc")
            Doc_tham_so_he_thong()
            For Each drData In ndtTemp.Rows
                ' Students without a record get an empty letter grade, and nothing else is filled
                ' beyond the unlocked flag and the -1 indexes.
                idx_diem = Tim_idx(drData.Item("ID_sv"), ID_mon)
                drData.Item("Locked") = 0
                drData.Item("idx_diem") = -1
                drData.Item("idx_diem_thi") = -1
                If idx_diem >= 0 Then
                    Dim DiemSV As TELVILIODiem = arrDiem.Item(idx_diem)
                    drData.Item("idx_diem") = idx_diem
                    drData.Item("ID_diem") = DiemSV.ID_diem
                    '*****************Xây dựng điểm theo thành phần của sinh viên tại từng học kỳ**************************************
                    If idx_mon >= 0 Then
                        For Cot As Integer = 0 To dsThanhPhanDiem.Count - 1
                            If dsThanhPhanDiem(Cot).Checked Then
                                ID_thanh_phan = dsThanhPhanDiem(Cot).ID_thanh_phan
                                ' Component scores are matched on the record's own Hoc_ky and
                                ' Nam_hoc, so different students can draw from different terms.
                                idx_diem_thanh_phan = DiemSV.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, DiemSV.Hoc_ky, DiemSV.Nam_hoc, Ky_phu)
                                If idx_diem_thanh_phan >= 0 Then
                                    Diem_thanh_phan = DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_diem_thanh_phan).Diem
                                    drData.Item(dsThanhPhanDiem(Cot).Ky_hieu) = Math.Round(Diem_thanh_phan, Lam_tron_TBCMH)
                                End If
                            End If
                        Next
                    End If
                    '*****************************************************************************************************
                    Diem_thi = DiemSV.dsDiemThi.Diem_thi_lan(DiemSV.Hoc_ky, DiemSV.Nam_hoc, 2, Ky_phu)
                    drData.Item("idx_diem_thi") = DiemSV.dsDiemThi.idx_diem_thi(DiemSV.Hoc_ky, DiemSV.Nam_hoc, 2, Ky_phu)
                    drData.Item("Hoc_ky") = DiemSV.Hoc_ky
                    drData.Item("Nam_hoc") = DiemSV.Nam_hoc
                    If Diem_thi >= 0 Then
                        drData.Item("Diem_thi") = Diem_thi
                    Else
                        drData.Item("Diem_thi") = DBNull.Value
                    End If
                    drData.Item("ID_diem") = DiemSV.ID_diem
                    drData.Item("Diem_chu") = DiemSV.dsDiemThi.Diem_chu_lan(2, DiemSV.Hoc_ky, DiemSV.Nam_hoc, Ky_phu)
                    If DiemSV.dsDiemThi.TBCMH_lan(2, DiemSV.Hoc_ky, DiemSV.Nam_hoc, Ky_phu) >= 0 Then
                        drData.Item("TBCMH") = Math.Round(DiemSV.dsDiemThi.TBCMH_lan(2, DiemSV.Hoc_ky, DiemSV.Nam_hoc, Ky_phu), Lam_tron_TBCMH)
                    End If
                    drData.Item("Ghi_chu") = DiemSV.dsDiemThi.Ghi_chu_lan(2, DiemSV.Hoc_ky, DiemSV.Nam_hoc, Ky_phu)
                    drData.Item("Locked") = DiemSV.dsDiemThi.Diem_thi_lan_Locked(2, DiemSV.Hoc_ky, DiemSV.Nam_hoc, Ky_phu)
                    ' Counting follows the same rules as the first attempt, applied to the stored
                    ' attempt-2 note. There is no attendance override and no pass/fail count.
                    If Not (DiemSV.dsDiemThi.Ghi_chu_lan(2, DiemSV.Hoc_ky, DiemSV.Nam_hoc, Ky_phu).ToUpper = "K" Or DiemSV.dsDiemThi.Ghi_chu_lan(2, DiemSV.Hoc_ky, DiemSV.Nam_hoc, Ky_phu).ToUpper = "P" Or DiemSV.dsDiemThi.Ghi_chu_lan(2, DiemSV.Hoc_ky, DiemSV.Nam_hoc, Ky_phu).ToUpper = "V") Then
                        Tong_SV_Du_DKDT = Tong_SV_Du_DKDT + 1
                    End If
                    If DiemSV.dsDiemThi.Ghi_chu_lan(2, DiemSV.Hoc_ky, DiemSV.Nam_hoc, Ky_phu).ToUpper = "K" Then
                        Tong_SV_KoDu_DKDT = Tong_SV_KoDu_DKDT + 1
                    End If
                    If DiemSV.dsDiemThi.Ghi_chu_lan(2, DiemSV.Hoc_ky, DiemSV.Nam_hoc, Ky_phu).ToUpper = "P" Then
                        Tong_SV_VangThi_CoPhep = Tong_SV_VangThi_CoPhep + 1
                    End If
                    If DiemSV.dsDiemThi.Ghi_chu_lan(2, DiemSV.Hoc_ky, DiemSV.Nam_hoc, Ky_phu).ToUpper = "V" Then
                        Tong_SV_VangThi_KoPhep = Tong_SV_VangThi_KoPhep + 1
                    End If
                Else
                    drData.Item("Diem_chu") = ""
                End If
            Next
            ' As in the first-attempt sheet, the four totals sit only on the last row.
            If ndtTemp.Rows.Count > 0 Then
                ndtTemp.Rows(ndtTemp.Rows.Count - 1).Item("Tong_SV_Du_DKDT") = Tong_SV_Du_DKDT
                ndtTemp.Rows(ndtTemp.Rows.Count - 1).Item("Tong_SV_KoDu_DKDT") = Tong_SV_KoDu_DKDT
                ndtTemp.Rows(ndtTemp.Rows.Count - 1).Item("Tong_SV_VangThi_CoPhep") = Tong_SV_VangThi_CoPhep
                ndtTemp.Rows(ndtTemp.Rows.Count - 1).Item("Tong_SV_VangThi_KoPhep") = Tong_SV_VangThi_KoPhep
            End If
            Return ndtTemp
        End Function
        ''' <summary>
        ''' Builds the first-attempt sheet for exam organization. The rows are ordered by the
        ''' OrderBy column, and the sheet has no group averages, totals, candidate numbers or row
        ''' numbering.
        ''' </summary>
        Public Function DanhSachDiemThiLan1_ToChucThi(ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal Ky_phu As Boolean) As DataTable
            Dim dv As DataView = mdtDanhSachSinhVien.Copy.DefaultView
            dv.Sort = "OrderBy"
            ' ToTable materializes the sorted view, so the loop below walks the rows in OrderBy
            ' order. mdtDanhSachSinhVien must have an OrderBy column, or setting Sort throws.
            Dim ndtTemp As DataTable = dv.ToTable
            Dim drData As DataRow
            Dim idx_diem As Integer = -1
            Dim idx_diem_thanh_phan As Integer = -1
            Dim ID_thanh_phan As Integer
            Dim Diem_thanh_phan As Double
            Dim idx_mon As Integer = Tim_idx(ID_mon)
            Dim Diem_thi As Double = -1
            For i As Integer = 0 To dsThanhPhanDiem.Count - 1
                ' Every component gets a column here, checked or not, but only checked ones are
                ' filled below. Unchecked columns stay DBNull.
                ndtTemp.Columns.Add(dsThanhPhanDiem(i).Ky_hieu)
            Next
            ndtTemp.Columns.Add("idx_diem")
            ndtTemp.Columns.Add("idx_diem_thi")
            ndtTemp.Columns.Add("ID_diem")
            ndtTemp.Columns.Add("Diem_thi", System.Type.GetType("System.Double"))
            ndtTemp.Columns.Add("Diem_chu")
            ndtTemp.Columns.Add("TBCMH", System.Type.GetType("System.Double"))
            ndtTemp.Columns.Add("imgLock")
            ndtTemp.Columns.Add("Locked")
            ndtTemp.Columns.Add("Ghi_chu")

            Doc_tham_so_he_thong()
            For Each drData In ndtTemp.Rows
                idx_diem = Tim_idx(drData.Item("ID_sv"), ID_mon)
                drData.Item("Locked") = 0
                drData.Item("idx_diem") = -1
                drData.Item("idx_diem_thi") = -1
                If idx_diem >= 0 Then
                    Dim DiemSV As TELVILIODiem = arrDiem.Item(idx_diem)
                    drData.Item("idx_diem") = idx_diem
                    drData.Item("ID_diem") = DiemSV.ID_diem
                    '*****************Xây dựng điểm theo thành phần của sinh viên tại từng học kỳ**************************************
                    If idx_mon >= 0 Then
                        For Cot As Integer = 0 To dsThanhPhanDiem.Count - 1
                            If dsThanhPhanDiem(Cot).Checked Then
                                ID_thanh_phan = dsThanhPhanDiem(Cot).ID_thanh_phan
                                ' Component scores use the requested term, year and Ky_phu,
                                ' matching the first-attempt sheet.
                                idx_diem_thanh_phan = DiemSV.dsDiemThanhPhan.Tim_idx(ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_phu)
                                If idx_diem_thanh_phan >= 0 Then
                                    Diem_thanh_phan = DiemSV.dsDiemThanhPhan.TELVILIODiemThanhPhan(idx_diem_thanh_phan).Diem
                                    drData.Item(dsThanhPhanDiem(Cot).Ky_hieu) = Math.Round(Diem_thanh_phan, Lam_tron_TBCMH)
                                End If
                            End If
                        Next
                    End If
                    '*****************************************************************************************************
                    Diem_thi = DiemSV.dsDiemThi.Diem_thi_lan(Hoc_ky, Nam_hoc, 1, Ky_phu)
                    drData.Item("idx_diem_thi") = DiemSV.dsDiemThi.idx_diem_thi(Hoc_ky, Nam_hoc, 1, Ky_phu)
                    If Diem_thi >= 0 Then
                        ' Stored unrounded in a Double column. A negative value becomes DBNull.
                        drData.Item("Diem_thi") = Diem_thi
                    Else
                        drData.Item("Diem_thi") = DBNull.Value
                    End If
                    drData.Item("ID_diem") = DiemSV.ID_diem
                    drData.Item("Diem_chu") = DiemSV.dsDiemThi.Diem_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu)
                    If DiemSV.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, Ky_phu) >= 0 Then
                        drData.Item("TBCMH") = Math.Round(DiemSV.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, Ky_phu), Lam_tron_TBCMH)
                    End If
                    ' The stored note is shown as is, with no zero-attendance override.
                    drData.Item("Ghi_chu") = DiemSV.dsDiemThi.Ghi_chu_lan(1, Hoc_ky, Nam_hoc, Ky_phu)
                    drData.Item("Locked") = DiemSV.dsDiemThi.Diem_thi_lan_Locked(1, Hoc_ky, Nam_hoc, Ky_phu)
                Else
                    ' Students without a score record show an empty letter grade, with indexes
                    ' left at -1.
                    drData.Item("Diem_chu") = ""
                End If
            Next
            Return ndtTemp
        End Function

    End Class
End Namespace
