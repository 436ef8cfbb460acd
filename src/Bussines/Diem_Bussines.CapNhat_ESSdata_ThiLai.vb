' Validates score rows imported from a spreadsheet table, converts an exam score plus weighted
' component scores into a course average and letter grade, and builds student lists for organising
' retakes. CapNhat_ESSdata takes each input row through a student lookup, value checks and a query
' of stored scores, then files it in one of four result tables. Before adding a row it sorts and
' searches two of the other tables by ID_sv, so a student already placed there is not added again.
' TinhTBCMH_DiemChu works alone from a stored score id and an exam score. TongHopDiemThiLai counts
' students per subject by calling TongHopDiemThiLai_ThieuDiem_SinhVien, which reloads system
' parameters and then scans a copy of mdtDanhSachSinhVien against arrDiem.
Imports System.Data.SqlClient
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess.Diem_DataAccess
Imports TELVILIO.Objects.DanhMucDungChung
Imports TELVILIO.Data
Imports TELVILIO.Utils
Imports TELVILIO.Data.CoSoDuLieu

Namespace Bussines
    Partial Public Class Diem_Bussines

#Region "Khai bao bien cuc bo"
#End Region

#Region " Cap nhat kq thi thong qua file excel, thong tin truyen vao la 1 datatable"
        ''' <summary>
        ''' Every ByRef output table is replaced with a new empty table at the start, so any table
        ''' the caller passes in is discarded. FieldMa and FieldDiem name the input columns that
        ''' hold the student code and the score. ID_thanh_phan = 0 means the row carries a whole
        ''' exam score for attempt Lan_thi. Any other value means a component score, and Ty_le is
        ''' written into the new rows.
        ''' </summary>
        Public Sub CapNhat_ESSdata(ByVal dt As DataTable, ByVal ID_dv As String, ByVal Hoc_ky As String, ByVal Nam_hoc As String, ByVal Lan_thi As Byte, _
                                   ByVal ID_mon As Long, _
                                        ByVal FieldMa As String, ByVal FieldDiem As String, _
                                        ByRef dtDiem_TonTai As DataTable, _
                                        ByRef dtDiem_MoiTonTai As DataTable, _
                                        ByRef dtDiem_Sai As DataTable, _
                                        ByRef dtDiem_MoiChuan As DataTable, _
                                Optional ByVal ID_thanh_phan As Long = 0, Optional ByVal Ty_le As Long = 0)
            Dim M As Long
            Dim Ma As String = ""
            ' Holds the student id left by getThongtin_sinhvien. It is declared once outside the
            ' loop and is not cleared between rows.
            Dim mstr_ID As String = ""
            Dim dr As DataRow
            Dim Diem_Tinh As String = ""
            Dim Ten_lop As String = ""
            Dim Ngay_sinh As String = ""

            ' Filled by the student lookup. When it is empty, the row is rejected with the message
            ' that the subject is not in the student's training programme.
            Dim dt_Tach As String = ""

            ' All four outputs share NewTable's columns, because Clone copies the schema without
            ' rows. In every branch a row added to dtDiem_MoiTonTai is added together with a
            ' companion row in dtDiem_TonTai, so the two grow in step.
            dtDiem_TonTai = NewTable()
            dtDiem_MoiTonTai = dtDiem_TonTai.Clone
            dtDiem_Sai = dtDiem_TonTai.Clone
            dtDiem_MoiChuan = dtDiem_TonTai.Clone


            For M = 0 To dt.Rows.Count - 1
                dr = dt.Rows(M)
                ' A DBNull code is treated as empty. Rows with a blank code, or whose lookup
                ' leaves mstr_ID blank, end up in no output table.
                Ma = IIf(IsDBNull(dr(FieldMa)) = True, "", dr(FieldMa))
                If Trim(Ma) <> "" Then
                    ''Lay ID sinh vien

                    getThongtin_sinhvien(Ma, ID_mon, mstr_ID, Ten_lop, dt_Tach, Ngay_sinh)

                    If Trim(mstr_ID) <> "" Then
                        '' Kiem tra xem mon ma dang thi co trong cung thong tin chi tiet hay khong?

                        Diem_Tinh = IIf(IsDBNull(dr(FieldDiem)) = True, "", dr(FieldDiem))
                        ''Kiem tra diem

                        If Trim(Diem_Tinh) = "" Then
                            ' DataView.Find only works on the column named in Sort, so Sort is set
                            ' just before each Find. An error row is skipped when the student
                            ' already sits in the new-existing or new-valid table. The error table
                            ' itself is not searched, so two blank scores for one student give two
                            ' error rows.
                            dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                            dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                            If dtDiem_MoiTonTai.DefaultView.Find(mstr_ID) < 0 And dtDiem_MoiChuan.DefaultView.Find(mstr_ID) < 0 Then
                                AddRowTable(dtDiem_Sai, mstr_ID, Ma, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_Tinh, "Chưa có điểm", dt_Tach, Ten_lop, Ngay_sinh)
                            End If

                        ElseIf Not IsNumeric(Diem_Tinh) Then
                            dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                            dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                            If dtDiem_MoiTonTai.DefaultView.Find(mstr_ID) < 0 And dtDiem_MoiChuan.DefaultView.Find(mstr_ID) < 0 Then
                                AddRowTable(dtDiem_Sai, mstr_ID, Ma, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_Tinh, "Dữ liệu điểm phải là giá trị số", dt_Tach, Ten_lop, Ngay_sinh)
                            End If
                        ElseIf Diem_Tinh > 10 Or Diem_Tinh < 0 Then
                            ' The text score is compared with numbers through VB's implicit
                            ' conversion to Double. IsNumeric has already passed at this point.
                            ' For example, "10.5" and "-1" are rejected, while "10" and "0" are
                            ' accepted.
                            dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                            dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                            If dtDiem_MoiTonTai.DefaultView.Find(mstr_ID) < 0 And dtDiem_MoiChuan.DefaultView.Find(mstr_ID) < 0 Then
                                AddRowTable(dtDiem_Sai, mstr_ID, Ma, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_Tinh, "Dữ liệu điểm phải >=0 và <=10", dt_Tach, Ten_lop, Ngay_sinh)
                            End If
                        ElseIf dt_Tach = "" Then
                            dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                            dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                            If dtDiem_MoiTonTai.DefaultView.Find(mstr_ID) < 0 And dtDiem_MoiChuan.DefaultView.Find(mstr_ID) < 0 Then
                                AddRowTable(dtDiem_Sai, mstr_ID, Ma, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_Tinh, "Môn học này chưa có trong Chương trình đào tạo của sinh viên", dt_Tach, Ten_lop, Ngay_sinh)
                            End If
                        Else
                            ' Kiem tra xem nam hoc hoc ky can cap nhat co chua neu chua co thi khong cap nhat???
                            If ID_thanh_phan = 0 Then
                                ' Whole-exam path: this returns the student's stored scores for
                                ' the subject across attempts. The flag becomes True only when
                                ' some row has a non-empty ID_diem. Rows without an ID_diem are
                                ' treated like no stored score at all.
                                Dim dtdiem As DataTable = getDiem_Sinhvien(ID_dv, mstr_ID, ID_mon)
                                Dim flag As Boolean = False
                                For j As Integer = 0 To dtdiem.Rows.Count - 1
                                    If dtdiem.Rows(j).Item("ID_diem").ToString().Trim() <> "" Then flag = True
                                Next
                                If dtdiem.Rows.Count > 0 AndAlso flag Then
                                    If Lan_thi = 2 Then
                                        ' Setting "1=1" first and then the real expression leaves
                                        ' the view filtered by the second expression only. Any
                                        ' earlier filter is replaced.
                                        dtdiem.DefaultView.RowFilter = "1=1"
                                        dtdiem.DefaultView.RowFilter = "Lan_thi=1"
                                        ' A retake needs a stored attempt 1 row, or it is
                                        ' rejected.
                                        If dtdiem.DefaultView.Count = 0 Then
                                            dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                            dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                            If dtDiem_MoiTonTai.DefaultView.Find(mstr_ID) < 0 And dtDiem_MoiChuan.DefaultView.Find(mstr_ID) < 0 Then
                                                AddRowTable(dtDiem_Sai, mstr_ID, Ma, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_Tinh, "Chưa có điểm thi lần 1", dt_Tach, Ten_lop, Ngay_sinh)
                                            End If
                                        Else
                                            dtdiem.DefaultView.RowFilter = "1=1"
                                            dtdiem.DefaultView.RowFilter = "Lan_thi=1"
                                            Dim ID_diem_m As Integer = 0
                                            ' The ID_diem_main of the attempt-1 row is kept so a
                                            ' new attempt-2 row can be linked to the same main
                                            ' record. It stays 0 when there is none.
                                            If dtdiem.DefaultView.Count > 0 Then ID_diem_m = dtdiem.DefaultView.Item(0)("ID_diem_main")
                                            dtdiem.DefaultView.RowFilter = "1=1"
                                            dtdiem.DefaultView.RowFilter = "Lan_thi=2"
                                            ' A stored attempt 2 is reported as existing, paired
                                            ' with its stored row, as attempt 1 is below.
                                            If dtdiem.DefaultView.Count > 0 Then
                                                ' A stored attempt-2 row is blocked when the student
                                                ' is already in the error table or the new-valid
                                                ' table.
                                                dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                                dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                                If dtDiem_Sai.DefaultView.Find(mstr_ID) < 0 And dtDiem_MoiChuan.DefaultView.Find(mstr_ID) < 0 Then
                                                    ' The new row takes Hoc_ky and Nam_hoc from the
                                                    ' stored row, not from the parameters. Its companion
                                                    ' in dtDiem_TonTai carries the stored score, Locked,
                                                    ' ID_diem and ID_diem_main.
                                                    AddRowTable(dtDiem_MoiTonTai, mstr_ID, Ma, dtdiem.DefaultView.Item(0)("Hoc_ky"), dtdiem.DefaultView.Item(0)("Nam_hoc").ToString(), Lan_thi, ID_dv, ID_mon, _
                                                   ID_thanh_phan, Ty_le, Diem_Tinh, "Dữ liệu điểm đã có trong CSDL", dt_Tach, Ten_lop, Ngay_sinh)
                                                    AddRowTable(dtDiem_TonTai, mstr_ID, Ma, dtdiem.DefaultView.Item(0)("Hoc_ky"), dtdiem.DefaultView.Item(0)("Nam_hoc").ToString(), Lan_thi, ID_dv, ID_mon, _
                                                      ID_thanh_phan, Ty_le, dtdiem.DefaultView.Item(0)("Diem_thi").ToString(), "Dữ liệu điểm trong CSDL", dt_Tach, Ten_lop, Ngay_sinh, dtdiem.DefaultView.Item(0)("Locked").ToString(), dtdiem.DefaultView.Item(0)("ID_diem").ToString(), dtdiem.DefaultView.Item(0)("ID_diem_main").ToString())
                                                End If
                                            ElseIf ID_diem_m > 0 Then
                                                dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                                dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                                If dtDiem_Sai.DefaultView.Find(mstr_ID) < 0 And dtDiem_MoiTonTai.DefaultView.Find(mstr_ID) < 0 Then
                                                    ' The trailing 0, 0 fill the Locked and ID_diem
                                                    ' slots. ID_diem_m links the new attempt-2 row to
                                                    ' the attempt-1 main record.
                                                    AddRowTable(dtDiem_MoiChuan, mstr_ID, Ma, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_Tinh, "Dữ liệu phù hợp", dt_Tach, Ten_lop, Ngay_sinh, 0, 0, ID_diem_m)
                                                End If
                                            Else
                                                dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                                dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                                If dtDiem_Sai.DefaultView.Find(mstr_ID) < 0 And dtDiem_MoiTonTai.DefaultView.Find(mstr_ID) < 0 Then
                                                    AddRowTable(dtDiem_MoiChuan, mstr_ID, Ma, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_Tinh, "Dữ liệu phù hợp", dt_Tach, Ten_lop, Ngay_sinh)
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' With usable stored scores, Lan_thi = 3 adds nothing, and
                                        ' so does any Lan_thi other than 1 or 2. Such rows land in
                                        ' no output table.
                                        If Lan_thi = 3 Then
                                        ElseIf Lan_thi = 1 Then
                                            dtdiem.DefaultView.RowFilter = "1=1"
                                            dtdiem.DefaultView.RowFilter = "Lan_thi=1"
                                            ' An attempt 1 counts as existing only when its
                                            ' ID_diem is non-empty. If no such row is found, the
                                            ' input row lands in no output table, even though the
                                            ' flag was True.
                                            If dtdiem.DefaultView.Count > 0 AndAlso dtdiem.DefaultView.Item(0)("ID_diem").ToString().Trim() <> "" Then
                                                dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                                dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                                If dtDiem_Sai.DefaultView.Find(mstr_ID) < 0 And dtDiem_MoiChuan.DefaultView.Find(mstr_ID) < 0 Then
                                                    AddRowTable(dtDiem_MoiTonTai, mstr_ID, Ma, dtdiem.DefaultView.Item(0)("Hoc_ky"), dtdiem.DefaultView.Item(0)("Nam_hoc").ToString(), Lan_thi, ID_dv, ID_mon, _
                                                   ID_thanh_phan, Ty_le, Diem_Tinh, "Dữ liệu điểm đã có trong CSDL", dt_Tach, Ten_lop, Ngay_sinh)
                                                    AddRowTable(dtDiem_TonTai, mstr_ID, Ma, dtdiem.DefaultView.Item(0)("Hoc_ky"), dtdiem.DefaultView.Item(0)("Nam_hoc").ToString(), Lan_thi, ID_dv, ID_mon, _
                                                      ID_thanh_phan, Ty_le, dtdiem.DefaultView.Item(0)("Diem_thi").ToString(), "Dữ liệu điểm trong CSDL", dt_Tach, Ten_lop, Ngay_sinh, dtdiem.DefaultView.Item(0)("Locked").ToString(), dtdiem.DefaultView.Item(0)("ID_diem").ToString(), dtdiem.DefaultView.Item(0)("ID_diem_main").ToString())

                                                End If

                                            End If

                                        End If

                                    End If
                                Else
                                    ' Without a usable stored score only attempt 1 is accepted.
                                    ' Every other attempt goes to the error table with the message
                                    ' that scores must be converted to attempt 1.
                                    If Lan_thi = 1 Then
                                        If dtdiem.Rows.Count > 0 Then
                                            dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                            dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                            If dtDiem_Sai.DefaultView.Find(mstr_ID) < 0 And dtDiem_MoiTonTai.DefaultView.Find(mstr_ID) < 0 Then
                                                ' No filter has been set on this view in this
                                                ' branch, so Item(0) is the first returned row. Its
                                                ' ID_diem_main links the new row to the existing
                                                ' main record.
                                                AddRowTable(dtDiem_MoiChuan, mstr_ID, Ma, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_Tinh, "Dữ liệu phù hợp", dt_Tach, Ten_lop, Ngay_sinh, _
                                                            0, 0, dtdiem.DefaultView.Item(0)("ID_diem_main").ToString())
                                            End If
                                        Else
                                            dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                            dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                            If dtDiem_Sai.DefaultView.Find(mstr_ID) < 0 And dtDiem_MoiTonTai.DefaultView.Find(mstr_ID) < 0 Then
                                                AddRowTable(dtDiem_MoiChuan, mstr_ID, Ma, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_Tinh, "Dữ liệu phù hợp", dt_Tach, Ten_lop, Ngay_sinh)
                                            End If

                                        End If

                                    Else
                                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                        dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                        If dtDiem_MoiTonTai.DefaultView.Find(mstr_ID) < 0 And dtDiem_MoiChuan.DefaultView.Find(mstr_ID) < 0 Then
                                            AddRowTable(dtDiem_Sai, mstr_ID, Ma, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_Tinh, "Phải chuyển về điểm lần thi 1", dt_Tach, Ten_lop, Ngay_sinh)
                                        End If

                                    End If


                                End If

                            Else

                                ' Component path: this fetches all component scores for the
                                ' student and subject, then narrows them to the target component.
                                ' Lan_thi is not consulted anywhere in this path.
                                Dim dtDiemTP As DataTable = getDiemTP_Sinhvien(ID_dv, mstr_ID, ID_mon, 0)

                                dtDiemTP.DefaultView.RowFilter = "1=1"
                                dtDiemTP.DefaultView.RowFilter = "ID_thanh_phan=" & ID_thanh_phan

                                ' The component already has a stored score. The new row keeps the
                                ' file's Hoc_ky, Nam_hoc and Ty_le. Its companion takes Hoc_ky,
                                ' Nam_hoc, Ty_le, Diem and Locked_TP from the stored component.
                                If dtDiemTP.DefaultView.Count > 0 Then
                                    dtDiem_Sai.DefaultView.Sort = "ID_sv"

                                    dtDiem_MoiChuan.DefaultView.Sort = "ID_sv"
                                    If dtDiem_Sai.DefaultView.Find(mstr_ID) < 0 And dtDiem_MoiChuan.DefaultView.Find(mstr_ID) < 0 Then
                                        AddRowTable(dtDiem_MoiTonTai, mstr_ID, Ma, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_Tinh, _
                                            "Dữ liệu điểm đã có trong CSDL", dt_Tach, Ten_lop, Ngay_sinh)
                                        AddRowTable(dtDiem_TonTai, mstr_ID, Ma, dtDiemTP.DefaultView.Item(0)("Hoc_ky"), dtDiemTP.DefaultView.Item(0)("Nam_hoc"), Lan_thi, ID_dv, ID_mon, ID_thanh_phan, dtDiemTP.DefaultView.Item(0)("Ty_le"), _
                                            dtDiemTP.DefaultView.Item(0)("Diem"), "Dữ liệu điểm trong CSDL", dt_Tach, Ten_lop, Ngay_sinh, dtDiemTP.DefaultView.Item(0)("Locked_TP").ToString(), dtDiemTP.DefaultView.Item(0)("ID_diem").ToString(), dtDiemTP.DefaultView.Item(0)("ID_diem_main").ToString())
                                    End If

                                Else

                                    ' Other components exist but not this one. Rows(0) ignores the
                                    ' view filter and supplies the ID_diem_main that links the new
                                    ' component to the same main record.
                                    If dtDiemTP.Rows.Count > 0 Then
                                        dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                        If dtDiem_Sai.DefaultView.Find(mstr_ID) < 0 And dtDiem_MoiTonTai.DefaultView.Find(mstr_ID) < 0 Then
                                            AddRowTable(dtDiem_MoiChuan, mstr_ID, Ma, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_Tinh, "Dữ liệu phù hợp", dt_Tach, Ten_lop, Ngay_sinh, 0, 0, dtDiemTP.Rows(0)("ID_diem_main").ToString())
                                        End If

                                    Else
                                        ' No component scores are stored at all, so the new row is
                                        ' added without any link ids.
                                        dtDiem_Sai.DefaultView.Sort = "ID_sv"
                                        dtDiem_MoiTonTai.DefaultView.Sort = "ID_sv"
                                        If dtDiem_Sai.DefaultView.Find(mstr_ID) < 0 And dtDiem_MoiTonTai.DefaultView.Find(mstr_ID) < 0 Then
                                            AddRowTable(dtDiem_MoiChuan, mstr_ID, Ma, Hoc_ky, Nam_hoc, Lan_thi, ID_dv, ID_mon, ID_thanh_phan, Ty_le, Diem_Tinh, "Dữ liệu phù hợp", dt_Tach, Ten_lop, Ngay_sinh)
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                dr = Nothing
            Next
        End Sub

#End Region

#Region "Quy doi tu diem thi sang tbcmh, diem chu"
        ''' <summary>
        ''' Computes a weighted average. Each component adds Ty_le × Diem, and the exam score fills
        ''' the remaining weight up to 100. The sum is then divided by 100. For example, components
        ''' 20% at 6 and 30% at 8 with exam 7 give 120 + 240 + 7×50 = 710, so TBCMH = 7.1. The
        ''' letter grade is then looked up from TBCMH.
        ''' </summary>
        Public Sub TinhTBCMH_DiemChu(ByVal ID_diem As Integer, ByVal TELVILIODiemThi As Double, ByRef TBCMH As Double, ByRef Diem_chu As String)
            Dim strThanhPhan As DataTable
            Dim i As Integer
            HienThi_TELVILIODiemQuyDoi() 'doc cau hinh cua quy doi tu so sang chu => phuc vu cho ham tinh TBCMH chinh xac var Diem_chu
            ' When ID_diem is 0 or negative, or no components are stored, TBCMH is simply the exam
            ' score rounded to two decimals.
            If ID_diem > 0 Then
                Dim daDiem As New TELVILIO.DataAccess.Diem_DataAccess
                strThanhPhan = daDiem.HienThi_TELVILIODiemTP(ID_diem)
                If strThanhPhan.Rows.Count > 0 Then
                    Dim tongTyle As Integer = 0
                    Dim tong As Double = 0
                    For i = 0 To strThanhPhan.Rows.Count - 1
                        ' Every component's weight is counted even when its score is blank. A
                        ' blank component therefore adds 0 but still shrinks the exam's share. For
                        ' example, weights 20 and 30 with scores 6 and blank, and exam 7, give 120
                        ' + 350 = 470, so TBCMH = 4.7.
                        tongTyle += strThanhPhan.Rows(i).Item("Ty_le")
                        If strThanhPhan.Rows(i).Item("Diem").ToString() <> "" Then
                            tong += strThanhPhan.Rows(i).Item("Ty_le") * strThanhPhan.Rows(i).Item("Diem")
                        End If
                    Next
                    tong += TELVILIODiemThi * (100 - tongTyle)
                    ' When the sum is 0 or less, TBCMH is not assigned here and keeps whatever
                    ' value the caller passed in.
                    If tong > 0 Then
                        ' Math.Round defaults to rounding half to even. For example, 712.5 / 100 =
                        ' 7.125 becomes 7.12, not 7.13.
                        TBCMH = Math.Round(tong / 100, 2)
                    End If
                Else
                    TBCMH = Math.Round(TELVILIODiemThi, 2)
                End If
            Else
                TBCMH = Math.Round(TELVILIODiemThi, 2)
            End If
            ' Adding 0.00001 before the two-decimal rounding lifts values lying just under a
            ' midpoint. For example, 6.994999 becomes 6.995009 and rounds to 7.00 instead of 6.99.
            Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(Math.Round(TBCMH + 0.00001, 2))
        End Sub
#End Region

#Region "To chuc thi lai"
        ''' <summary>
        ''' Loads three named system parameters into class fields. So_lan_thi_lai is later passed to
        ''' the Hoc_lai checks. Any failure is rethrown to the caller.
        ''' </summary>
        Private Sub Doc_thamso_hethong()
            Try
                Dim mBussines As New ThamSoHeThong_Bussines
                LamTron_Diem_TongHop = mBussines.Doc_tham_so("LamTron_Diem_TongHop")
                Lam_tron_TBCMH = mBussines.Doc_tham_so("Lam_tron_TBCMH")
                So_lan_thi_lai = mBussines.Doc_tham_so("So_lan_thi_lai")
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' Reads through dtSub.DefaultView, so the caller's current filter and sort decide which
        ''' rows are copied and in what order. Every copied student is pre-ticked with Chon = True.
        ''' A Nothing input returns the empty table with its columns in place.
        ''' </summary>
        Public Function DanhSach_ToChucThiLai(ByVal dtSub As DataTable) As DataTable
            Dim dt As New DataTable
            dt.Columns.Add("Chon", GetType(Boolean))
            dt.Columns.Add("ID_sv", GetType(String))
            dt.Columns.Add("Ma_sv", GetType(String))
            dt.Columns.Add("Ho_ten", GetType(String))
            dt.Columns.Add("Ngay_sinh", GetType(Date))
            dt.Columns.Add("Ten_lop", GetType(String))
            If dtSub Is Nothing Then
                Return dt
            End If
            Dim nrow As DataRow
            For i As Integer = 0 To dtSub.DefaultView.Count - 1
                nrow = dt.NewRow
                nrow("ID_sv") = dtSub.DefaultView.Item(i).Item("ID_sv")
                nrow("Ma_sv") = dtSub.DefaultView.Item(i).Item("Ma_sv")
                nrow("Ho_ten") = dtSub.DefaultView.Item(i).Item("Ho_ten")
                nrow("Ngay_sinh") = dtSub.DefaultView.Item(i).Item("Ngay_sinh")
                nrow("Ten_lop") = dtSub.DefaultView.Item(i).Item("Ten_lop")
                nrow("Chon") = True
                dt.Rows.Add(nrow)
            Next

            Return dt
        End Function
        ''' <summary>
        ''' Sets So_sv on each subject row to the number of students the per-subject method returns.
        ''' The subject's Khong_tinh_TBCHT value is passed as the ChungChi flag. Each subject
        ''' triggers a fresh parameter read and a full scan of the student list.
        ''' </summary>
        Public Function TongHopDiemThiLai(ByVal Trang_thai As Integer, ByVal Optional Hoc_ky As Integer = 0, ByVal Optional Nam_hoc As String = "") As DataTable
            Dim dtMon As DataTable = TongHopDiemThiLai_mon(Trang_thai)
            For i As Integer = 0 To dtMon.Rows.Count - 1
                dtMon.Rows(i).Item("So_sv") = TongHopDiemThiLai_ThieuDiem_SinhVien(dtMon.Rows(i).Item("ID_mon"), dtMon.Rows(i).Item("Khong_tinh_TBCHT"), Trang_thai, Hoc_ky, Nam_hoc).Rows.Count
            Next
            Return dtMon
        End Function

        Public Function TongHopDiemThiLai_ThieuDiem_SinhVien(ByVal ID_mon As Integer, ByVal ChungChi As Boolean, ByVal Trang_thai As Integer, _
                                                             ByVal Optional Hoc_ky As Integer = 0, ByVal Optional Nam_hoc As String = "") As DataTable
            ' The parameters are reloaded first so that So_lan_thi_lai is current before the
            ' Hoc_lai checks run.
            Doc_thamso_hethong()
            Dim dtSub As New DataTable
            Dim dt As New DataTable

            ' Copy takes both the schema and the rows, so the loop walks its own snapshot of the
            ' student list.
            dtSub = mdtDanhSachSinhVien.Copy
            dt.Columns.Add("Chon", GetType(Boolean))
            dt.Columns.Add("ID_sv", GetType(String))
            dt.Columns.Add("Ma_sv", GetType(String))
            dt.Columns.Add("Ho_ten", GetType(String))
            dt.Columns.Add("Ngay_sinh", GetType(Date))
            dt.Columns.Add("Ten_lop", GetType(String))
            Dim idx As Integer
            Dim nrow As DataRow
            For j As Integer = 0 To dtSub.Rows.Count - 1
                ' Tim_idx gives this student's and subject's position in arrDiem. A negative
                ' result means there is no score record, and the student is skipped.
                idx = Tim_idx(dtSub.Rows(j).Item("ID_sv"), ID_mon)
                If idx >= 0 Then
                    Dim ds As TELVILIODiem
                    ds = arrDiem(idx)
                    Dim diem_chu As String = ds.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                    If Trang_thai = ConstTrang_thai_thilai.Tong_hop_diem_thi Then
                        ' The Check_KhongDuocThi exclusion only applies on the first side of the
                        ' Or. For a certificate subject (ChungChi True), passing Thi_lai_SauLan1
                        ' alone is enough.
                        If (ds.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, 2, False) = True And Check_KhongDuocThi(ds, ConstTrang_thai_thilai.Tong_hop_diem_thi) = False) Or (ChungChi = True And ds.Thi_lai_SauLan1(Hoc_ky, Nam_hoc, 2, False) = True) Then
                            nrow = dt.NewRow
                            nrow("Chon") = False
                            nrow("ID_sv") = dtSub.Rows(j).Item("ID_sv")
                            nrow("Ma_sv") = dtSub.Rows(j).Item("Ma_sv")
                            nrow("Ho_ten") = dtSub.Rows(j).Item("Ho_ten")
                            ' Ngay_sinh is copied only when its text is non-blank. Otherwise the
                            ' Date column stays DBNull instead of receiving an empty value.
                            If dtSub.Rows(j).Item("Ngay_sinh").ToString() <> "" Then
                                nrow("Ngay_sinh") = dtSub.Rows(j).Item("Ngay_sinh")
                            End If
                            nrow("Ten_lop") = dtSub.Rows(j).Item("Ten_lop")
                            dt.Rows.Add(nrow)

                        End If
                    ElseIf Trang_thai = ConstTrang_thai_thilai.Du_thi_lan_ke_tiep Then
                        ' The So_lan_thi_lai value loaded by Doc_thamso_hethong sets the limit for
                        ' both checks. The certificate variant applies only when ChungChi is True.
                        If ds.Hoc_lai(So_lan_thi_lai) = True Or (ChungChi = True And ds.Hoc_lai_monchungchi(So_lan_thi_lai)) Then
                            nrow = dt.NewRow
                            nrow("Chon") = False
                            nrow("ID_sv") = dtSub.Rows(j).Item("ID_sv")
                            nrow("Ma_sv") = dtSub.Rows(j).Item("Ma_sv")
                            nrow("Ho_ten") = dtSub.Rows(j).Item("Ho_ten")
                            If dtSub.Rows(j).Item("Ngay_sinh").ToString() <> "" Then
                                nrow("Ngay_sinh") = dtSub.Rows(j).Item("Ngay_sinh")
                            End If
                            nrow("Ten_lop") = dtSub.Rows(j).Item("Ten_lop")
                            dt.Rows.Add(nrow)
                        End If
                    ElseIf Trang_thai = ConstTrang_thai_thilai.Cam_Thi Then
                        If ds.GhiChu_X(Hoc_ky, Nam_hoc) = True Then
                            nrow = dt.NewRow
                            nrow("Chon") = False
                            nrow("ID_sv") = dtSub.Rows(j).Item("ID_sv")
                            nrow("Ma_sv") = dtSub.Rows(j).Item("Ma_sv")
                            nrow("Ho_ten") = dtSub.Rows(j).Item("Ho_ten")
                            If dtSub.Rows(j).Item("Ngay_sinh").ToString() <> "" Then
                                nrow("Ngay_sinh") = dtSub.Rows(j).Item("Ngay_sinh")
                            End If
                            nrow("Ten_lop") = dtSub.Rows(j).Item("Ten_lop")
                            dt.Rows.Add(nrow)
                        End If
                    ElseIf Trang_thai = ConstTrang_thai_thilai.Hoan_thi Then
                        If ds.GhiChu_I(Hoc_ky, Nam_hoc) = True Then
                            nrow = dt.NewRow
                            nrow("Chon") = False
                            nrow("ID_sv") = dtSub.Rows(j).Item("ID_sv")
                            nrow("Ma_sv") = dtSub.Rows(j).Item("Ma_sv")
                            nrow("Ho_ten") = dtSub.Rows(j).Item("Ho_ten")
                            If dtSub.Rows(j).Item("Ngay_sinh").ToString() <> "" Then
                                nrow("Ngay_sinh") = dtSub.Rows(j).Item("Ngay_sinh")
                            End If
                            nrow("Ten_lop") = dtSub.Rows(j).Item("Ten_lop")
                            dt.Rows.Add(nrow)
                        End If
                    ElseIf Trang_thai = ConstTrang_thai_thilai.Threshold Then
                        If ds.GhiChu_R = True Then
                            nrow = dt.NewRow
                            nrow("Chon") = False
                            nrow("ID_sv") = dtSub.Rows(j).Item("ID_sv")
                            nrow("Ma_sv") = dtSub.Rows(j).Item("Ma_sv")
                            nrow("Ho_ten") = dtSub.Rows(j).Item("Ho_ten")
                            If dtSub.Rows(j).Item("Ngay_sinh").ToString() <> "" Then
                                nrow("Ngay_sinh") = dtSub.Rows(j).Item("Ngay_sinh")
                            End If
                            nrow("Ten_lop") = dtSub.Rows(j).Item("Ten_lop")
                            dt.Rows.Add(nrow)
                        End If

                    ElseIf Trang_thai = ConstTrang_thai_thilai.Care_Threshold Or Trang_thai = ConstTrang_thai_thilai.Thi_nang_diem Then
                        ' Care_Threshold and Thi_nang_diem share this test. Any Trang_thai value
                        ' not matched by one of these branches adds no rows.
                        If ds.Thi_nang_diem_SauLan1(Hoc_ky, Nam_hoc, 2, False) = True Then
                            nrow = dt.NewRow
                            nrow("Chon") = False
                            nrow("ID_sv") = dtSub.Rows(j).Item("ID_sv")
                            nrow("Ma_sv") = dtSub.Rows(j).Item("Ma_sv")
                            nrow("Ho_ten") = dtSub.Rows(j).Item("Ho_ten")
                            If dtSub.Rows(j).Item("Ngay_sinh").ToString() <> "" Then
                                nrow("Ngay_sinh") = dtSub.Rows(j).Item("Ngay_sinh")
                            End If
                            nrow("Ten_lop") = dtSub.Rows(j).Item("Ten_lop")
                            dt.Rows.Add(nrow)
                        End If
                    End If
                End If

            Next
            ' Unlike DanhSach_ToChucThiLai, every returned student starts unticked, with Chon =
            ' False.
            Return dt
        End Function

#End Region

    End Class

End Namespace
