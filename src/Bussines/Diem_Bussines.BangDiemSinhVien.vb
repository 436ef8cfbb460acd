' Builds a student's transcript as a DataTable from the shared collections of this partial class.
' dsMonHoc supplies the subjects in row order, arrDiem holds the score records found through
' Tim_idx or Tim_idx_Diem_Max, and dsDiemQuyDoi maps letter grades to accumulation and numbers to
' letters. Each method builds its own columns, calls Doc_tham_so_he_thong, walks dsMonHoc once
' adding at most one row per ID_mon, and returns the table with its default view locked against
' edits. The methods differ in which aggregate scores they read and in how they filter or total
' the rows.
Option Strict Off
Imports TELVILIO.Objects
Imports TELVILIO.Utils
Imports TELVILIO.Data.Structs
Imports System.Data
Imports System.Data.SqlClient
Namespace Bussines

    Partial Public Class Diem_Bussines

#Region "Class method"

        ''' <summary>
        ''' Returns one row per subject in dsMonHoc that has a score record for ID_sv. It uses
        ''' best-attempt values over all terms (Diem_chu_max and TBCMH_max called with 0 and "") and
        ''' a first-attempt average for TBCMH1. Subjects whose Tim_idx result is negative are left
        ''' out, so the table can be empty.
        ''' </summary>
        Public Function BangDiemSinhVienFull(ByVal ID_sv As String) As DataTable
            Dim tble As DataTable
            Doc_thamso_hethong()
            tble = New DataTable
            tble.Columns.Add("ID_mon", GetType(Integer))
            tble.Columns.Add("Ky_hieu", GetType(String))
            tble.Columns.Add("Ten_mon", GetType(String))
            tble.Columns.Add("So_hoc_trinh", GetType(Double))
            tble.Columns.Add("TBCMH1", GetType(Double))
            tble.Columns.Add("TBCMH", GetType(Double))
            tble.Columns.Add("Diem_chu", GetType(String))
            tble.Columns.Add("Hoc_lai", GetType(Boolean))
            tble.Columns.Add("Tich_luy", GetType(Boolean))
            Doc_tham_so_he_thong()
            'Load tat ca cac Mon hoc phai hoc, khong phan biet truong, lop, nganh
            Dim New_row As DataRow
            Dim Diem_chu As String
            Dim idx As Integer
            Dim ID_mon As Integer
            Dim i As Integer
            ' Rows follow the order of dsMonHoc, not the order of arrDiem.
            For i = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon
                idx = Tim_idx(ID_sv, ID_mon)
                ' DataView.Find searches only on the sort key, so Sort must name ID_mon before the
                ' lookup. The lookup keeps a subject listed twice in dsMonHoc from producing a
                ' second row.
                tble.DefaultView.Sort = "ID_mon"
                If idx >= 0 Then
                    If tble.DefaultView.Find(ID_mon) < 0 Then
                        With CType(arrDiem.Item(idx), TELVILIODiem)
                            Diem_chu = .dsDiemThi.Diem_chu_max(0, "")
                            New_row = tble.NewRow
                            New_row("ID_mon") = CType(dsMonHoc.Item(i), TELVILIOMonHoc).ID_mon
                            New_row("Ky_hieu") = CType(dsMonHoc.Item(i), TELVILIOMonHoc).Ky_hieu
                            New_row("Ten_mon") = CType(dsMonHoc.Item(i), TELVILIOMonHoc).Ten_mon
                            New_row("So_hoc_trinh") = dsMonHoc(i).So_hoc_trinh
                            ' The 0.00001 nudge makes exact midpoints round up instead of to the
                            ' even neighbour, which is Math.Round's default. With Lam_tron_TBCMH =
                            ' 1, 6.25 alone rounds to 6.2, but 6.25001 rounds to 6.3. TBCMH_lan is
                            ' asked for attempt 1 in the record's own Hoc_ky and Nam_hoc.
                            New_row("TBCMH1") = Math.Round(.dsDiemThi.TBCMH_lan(1, .Hoc_ky, .Nam_hoc, False) + 0.00001, Lam_tron_TBCMH)
                            New_row("TBCMH") = Math.Round(.dsDiemThi.TBCMH_max(0, "") + 0.00001, Lam_tron_TBCMH)
                            New_row("Diem_chu") = Diem_chu
                            ' Only the letters F and F+ set Hoc_lai; any other letter, including
                            ' an empty one, gives False.
                            If Diem_chu = "F" Or Diem_chu = "F+" Then
                                New_row("Hoc_lai") = True
                            Else
                                New_row("Hoc_lai") = False
                            End If
                            ' Tich_luy is decided by dsDiemQuyDoi from the letter alone,
                            ' separately from Hoc_lai.
                            New_row("Tich_luy") = dsDiemQuyDoi.TichLuy(Diem_chu)
                            tble.Rows.Add(New_row)
                        End With
                    End If
                End If
            Next
            ' These flags make the returned view refuse delete, edit and new rows, so grids bound
            ' to it show the transcript read-only. The DataTable itself can still be changed
            ' through code.
            tble.DefaultView.AllowDelete = False
            tble.DefaultView.AllowEdit = False
            tble.DefaultView.AllowNew = False

            Return tble
        End Function


        ''' <summary>
        ''' Graduation transcript over the whole course, built from the TongHop aggregates. It
        ''' numbers the kept rows in STT and stores the credit-weighted average of best scores and
        ''' the credit total on the first row.
        ''' </summary>
        Public Function BangDiemSinhVienToanKhoa_TotNghiep(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Dim tble As DataTable
            tble = New DataTable
            tble.Columns.Add("ID_mon", GetType(Integer))
            tble.Columns.Add("Ky_hieu", GetType(String))
            tble.Columns.Add("Ten_mon", GetType(String))
            tble.Columns.Add("So_hoc_trinh", GetType(Integer))
            tble.Columns.Add("Diem_so", GetType(String))
            tble.Columns.Add("TBCMH", GetType(String))
            tble.Columns.Add("TBCMH_2Lan", GetType(String))
            tble.Columns.Add("TBCMH4_2Lan", GetType(String))
            tble.Columns.Add("TBCMH_2Lan_DiemChu", GetType(String))
            tble.Columns.Add("TBCMH1", GetType(String))
            tble.Columns.Add("Diem_chu", GetType(String))
            tble.Columns.Add("Hoc_ky", GetType(String))
            tble.Columns.Add("Nam_hoc", GetType(String))
            tble.Columns.Add("Tong_so_TC", GetType(Double))
            tble.Columns.Add("TBCHT_10", GetType(Double))
            tble.Columns.Add("STT", GetType(String))
            Doc_tham_so_he_thong()
            Dim idx As Integer
            Dim ID_mon As Integer
            Dim Diem_chu As String
            Dim i As Integer
            Dim tongSotinChi As Double, tong_TBCHT_He_10 As Double
            Dim sttMon As Integer = 0
            For i = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon
                ' A negative index means there is no score record for this subject, so it gets no
                ' row.
                idx = Tim_idx_Diem_Max(ID_sv, ID_mon)
                tble.DefaultView.Sort = "ID_mon"
                If idx >= 0 Then
                    If tble.DefaultView.Find(ID_mon) < 0 Then
                        With CType(arrDiem.Item(idx), TELVILIODiem)
                            ' The empty Then branch skips a subject whose record has Tinh_tich_luy
                            ' False and whose Nhom_tu_chon is above 100. Every other subject with
                            ' a record is emitted and counted.
                            If .Tinh_tich_luy = False And dsMonHoc(i).Nhom_tu_chon > 100 Then
                            Else
                                ' STT counts only the rows emitted, so skipped subjects leave no
                                ' gaps: the third subject kept is numbered 3 whatever came before
                                ' it.
                                sttMon += 1
                                Diem_chu = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0)
                                Dim New_row As DataRow = tble.NewRow
                                New_row("ID_mon") = CType(dsMonHoc.Item(i), TELVILIOMonHoc).ID_mon
                                New_row("Ky_hieu") = CType(dsMonHoc.Item(i), TELVILIOMonHoc).Ky_hieu
                                New_row("Ten_mon") = CType(dsMonHoc.Item(i), TELVILIOMonHoc).Ten_mon
                                New_row("So_hoc_trinh") = dsMonHoc(i).So_hoc_trinh
                                tongSotinChi += dsMonHoc(i).So_hoc_trinh
                                ' Each subject adds its rounded best average times its credits.
                                ' For example, 3 credits at 7.0 and 2 credits at 8.5 add 21 + 17 =
                                ' 38 over 5 credits.
                                tong_TBCHT_He_10 += Math.Round(.dsDiemThi.TBCMH_max_TongHop(0, "", 0) + 0.00001, Lam_tron_TBCMH) * dsMonHoc(i).So_hoc_trinh
                                New_row("TBCMH1") = Math.Round(.dsDiemThi.TBCMH_min_TongHop(), Lam_tron_TBCMH)
                                New_row("Diem_so") = Math.Round(.dsDiemThi.Diem_so_max_TongHop(0), Lam_tron_TBCMH)
                                ' When the best average is above the lowest one, the cell shows
                                ' both as "min-max", such as "4.5-7"; otherwise it shows the
                                ' single lowest value. IIf evaluates both result expressions every
                                ' time, so every aggregate here is computed on each row.
                                New_row("TBCMH_2Lan") = IIf(.dsDiemThi.TBCMH_max_TongHop(0, "", 0) > .dsDiemThi.TBCMH_min_TongHop(), Math.Round(.dsDiemThi.TBCMH_min_TongHop() + 0.00001, Lam_tron_TBCMH) & "-" & Math.Round(.dsDiemThi.TBCMH_max_TongHop(0, "", 0) + 0.00001, Lam_tron_TBCMH), Math.Round(.dsDiemThi.TBCMH_min_TongHop() + 0.00001, Lam_tron_TBCMH))
                                New_row("TBCMH_2Lan_DiemChu") = IIf(.dsDiemThi.TBCMH_max_TongHop(0, "", 0) > .dsDiemThi.TBCMH_min_TongHop(), .dsDiemThi.Diem_chu_min_TongHop() & "-" & .dsDiemThi.Diem_chu_max_TongHop(0, "", 0), .dsDiemThi.Diem_chu_min_TongHop())
                                New_row("TBCMH4_2Lan") = IIf(.dsDiemThi.TBCMH_max_TongHop(0, "", 0) > .dsDiemThi.TBCMH_min_TongHop(), .dsDiemThi.Diem_so_min_TongHop() & "-" & .dsDiemThi.Diem_so_max_TongHop(0), .dsDiemThi.Diem_so_min_TongHop())
                                ' The term and year shown come from the exam entry at index 0 of
                                ' dsDiemThi.
                                New_row("Hoc_ky") = .dsDiemThi(0).Hoc_ky_thi
                                New_row("Nam_hoc") = .dsDiemThi(0).Nam_hoc_thi
                                ' TBCMH stays DBNull when the best average is negative, while
                                ' Diem_chu is still filled.
                                If .dsDiemThi.TBCMH_max_TongHop(0, "", 0) >= 0 Then New_row("TBCMH") = Math.Round(.dsDiemThi.TBCMH_max_TongHop(0, "", 0) + 0.00001, Lam_tron_TBCMH)
                                New_row("Diem_chu") = Diem_chu
                                New_row("STT") = sttMon
                                tble.Rows.Add(New_row)
                            End If

                        End With
                    End If
                End If
            Next
            ' Row 0 carries the totals for the whole table, and the other rows leave both columns
            ' null. The view count check guarantees row 0 exists, and tongSotinChi > 0 prevents a
            ' division by zero. With the example above, TBCHT_10 = Round(38 / 5, 2) = 7.6 and
            ' Tong_so_TC = 5.
            If tble.DefaultView.Count > 0 AndAlso tongSotinChi > 0 Then
                tble.Rows(0).Item("TBCHT_10") = Math.Round(tong_TBCHT_He_10 / tongSotinChi, 2)
                tble.Rows(0).Item("Tong_so_TC") = tongSotinChi
            End If
            tble.DefaultView.AllowDelete = False
            tble.DefaultView.AllowEdit = False
            tble.DefaultView.AllowNew = False
            Return tble
        End Function

        ''' <summary>
        ''' Course transcript filtered by period, with three cases. Hoc_ky = 0 with an empty Nam_hoc
        ''' lists every subject using TongHop aggregates. Hoc_ky = 0 with a year keeps records whose
        ''' Nam_hoc equals it. Both set keeps records whose considered term and year match. These
        ''' conditions exclude one another, and a non-zero Hoc_ky with an empty Nam_hoc matches
        ''' none, so the table comes back empty.
        ''' </summary>
        Public Function BangDiemSinhVienToanKhoa(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Dim tble As DataTable
            tble = New DataTable
            tble.Columns.Add("ID_mon", GetType(Integer))
            tble.Columns.Add("Ky_hieu", GetType(String))
            tble.Columns.Add("Ten_mon", GetType(String))
            tble.Columns.Add("So_hoc_trinh", GetType(Integer))
            tble.Columns.Add("TBCMH", GetType(Double))
            ' These columns are Double here, so unlike the graduation table they hold one value
            ' and never a "min-max" range.
            tble.Columns.Add("TBCMH_2Lan", GetType(Double))
            tble.Columns.Add("TBCMH4_2Lan", GetType(Double))
            tble.Columns.Add("TBCMH_2Lan_DiemChu", GetType(String))
            tble.Columns.Add("TBCMH1", GetType(Double))
            tble.Columns.Add("Diem_chu", GetType(String))
            tble.Columns.Add("Hoc_ky", GetType(String))
            tble.Columns.Add("Nam_hoc", GetType(String))
            tble.Columns.Add("STT", GetType(String))
            Doc_tham_so_he_thong()
            Dim New_row As DataRow
            Dim idx As Integer
            Dim ID_mon As Integer
            Dim Diem_chu As String
            Dim i As Integer
            For i = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon
                idx = Tim_idx_Diem_Max(ID_sv, ID_mon)
                tble.DefaultView.Sort = "ID_mon"
                If idx >= 0 Then
                    If tble.DefaultView.Find(ID_mon) < 0 Then
                        If ID_mon = 144 And ID_sv = 458131 Then
                            ID_mon = 144
                        End If
                        ' Whole-course case: the scores are not restricted to any term or year.
                        If Hoc_ky = 0 And Nam_hoc = "" Then
                            With CType(arrDiem.Item(idx), TELVILIODiem)
                                If .Tinh_tich_luy = False And dsMonHoc(i).Nhom_tu_chon > 100 Then
                                Else
                                    Diem_chu = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0)
                                    New_row = tble.NewRow
                                    New_row("ID_mon") = CType(dsMonHoc.Item(i), TELVILIOMonHoc).ID_mon
                                    New_row("Ky_hieu") = CType(dsMonHoc.Item(i), TELVILIOMonHoc).Ky_hieu
                                    New_row("Ten_mon") = CType(dsMonHoc.Item(i), TELVILIOMonHoc).Ten_mon
                                    New_row("So_hoc_trinh") = dsMonHoc(i).So_hoc_trinh
                                    New_row("TBCMH_2Lan") = Math.Round(.dsDiemThi.TBCMH_max_TongHop(0, "", 0) + 0.00001, Lam_tron_TBCMH)
                                    New_row("TBCMH_2Lan_DiemChu") = .dsDiemThi.Diem_chu_max_TongHop(0, "", 0)
                                    New_row("TBCMH4_2Lan") = .dsDiemThi.Diem_so_max_TongHop(0)
                                    New_row("TBCMH1") = Math.Round(.dsDiemThi.TBCMH_min_TongHop() + 0.00001, Lam_tron_TBCMH)
                                    New_row("Hoc_ky") = .dsDiemThi(0).Hoc_ky_thi
                                    New_row("Nam_hoc") = .dsDiemThi(0).Nam_hoc_thi
                                    If .dsDiemThi.TBCMH_max_TongHop(0, "", 0) >= 0 Then
                                        New_row("TBCMH") = Math.Round(.dsDiemThi.TBCMH_max_TongHop(0, "", 0) + 0.00001, Lam_tron_TBCMH)
                                        ' The letter is recomputed from the rounded TBCMH so it
                                        ' matches the number shown; for example, 6.25 rounds to
                                        ' 6.3 first and is converted from that. When the best
                                        ' average is negative, the earlier Diem_chu_max_TongHop
                                        ' letter is kept and TBCMH stays null.
                                        Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(CType(New_row("TBCMH"), Double))
                                    End If
                                    New_row("Diem_chu") = Diem_chu
                                    tble.Rows.Add(New_row)
                                End If
                            End With
                        End If
                        If Hoc_ky = 0 And Nam_hoc <> "" Then
                            With CType(arrDiem.Item(idx), TELVILIODiem)
                                If .Tinh_tich_luy = False And dsMonHoc(i).Nhom_tu_chon > 100 Then
                                Else
                                    ' This filter compares the record's own Nam_hoc. The letters
                                    ' still come from Diem_chu_max over all periods, while
                                    ' TBCMH_max is called with term 0 and the requested year.
                                    If .Nam_hoc = Nam_hoc Then
                                        Diem_chu = .dsDiemThi.Diem_chu_max(0, "")
                                        New_row = tble.NewRow
                                        New_row("ID_mon") = CType(dsMonHoc.Item(i), TELVILIOMonHoc).ID_mon
                                        New_row("Ky_hieu") = CType(dsMonHoc.Item(i), TELVILIOMonHoc).Ky_hieu
                                        New_row("Ten_mon") = CType(dsMonHoc.Item(i), TELVILIOMonHoc).Ten_mon
                                        New_row("So_hoc_trinh") = dsMonHoc(i).So_hoc_trinh
                                        ' Attempt 1 is looked up in the term and year of the first
                                        ' exam entry. This average gets no 0.00001 nudge, so an
                                        ' exact midpoint rounds to the even neighbour.
                                        New_row("TBCMH1") = Math.Round(.dsDiemThi.TBCMH_lan(1, .dsDiemThi(0).Hoc_ky_thi, .dsDiemThi(0).Nam_hoc_thi, False), Lam_tron_TBCMH)
                                        New_row("TBCMH_2Lan") = Math.Round(.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                        New_row("TBCMH_2Lan_DiemChu") = .dsDiemThi.Diem_chu_max(0, "")
                                        New_row("TBCMH4_2Lan") = .dsDiemThi.Diem_so_max(0, "")
                                        New_row("Hoc_ky") = .dsDiemThi(0).Hoc_ky_thi
                                        New_row("Nam_hoc") = .dsDiemThi(0).Nam_hoc_thi
                                        If .dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) >= 0 Then
                                            New_row("TBCMH") = Math.Round(.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                            Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(CType(New_row("TBCMH"), Double))
                                        End If
                                        New_row("Diem_chu") = Diem_chu
                                        tble.Rows.Add(New_row)
                                    End If
                                End If
                            End With
                        End If
                        If Hoc_ky <> 0 And Nam_hoc <> "" Then
                            With CType(arrDiem.Item(idx), TELVILIODiem)
                                If .Tinh_tich_luy = False And dsMonHoc(i).Nhom_tu_chon > 100 Then
                                Else
                                    ' Both Nam_hoc_xet and Hoc_ky_xet must return exactly the
                                    ' requested year and term; a record for which either differs
                                    ' gets no row.
                                    If .dsDiemThi.Nam_hoc_xet(Hoc_ky, Nam_hoc) = Nam_hoc And .dsDiemThi.Hoc_ky_xet(Hoc_ky, Nam_hoc) = Hoc_ky Then
                                        Diem_chu = .dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                                        New_row = tble.NewRow
                                        New_row("ID_mon") = CType(dsMonHoc.Item(i), TELVILIOMonHoc).ID_mon
                                        New_row("Ky_hieu") = CType(dsMonHoc.Item(i), TELVILIOMonHoc).Ky_hieu
                                        New_row("Ten_mon") = CType(dsMonHoc.Item(i), TELVILIOMonHoc).Ten_mon
                                        New_row("So_hoc_trinh") = dsMonHoc(i).So_hoc_trinh
                                        New_row("TBCMH1") = Math.Round(.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, False), Lam_tron_TBCMH)
                                        New_row("TBCMH_2Lan") = Math.Round(.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                        New_row("TBCMH_2Lan_DiemChu") = .dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                                        New_row("TBCMH4_2Lan") = Math.Round(.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                        ' The term and year come from the parameters here, since
                                        ' the check above already required the record to match
                                        ' them.
                                        New_row("Hoc_ky") = Hoc_ky
                                        New_row("Nam_hoc") = Nam_hoc
                                        If .dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) >= 0 Then
                                            ' This nudge is 0.000001, a tenth of the one used on
                                            ' other lines; it still lifts an exact midpoint such
                                            ' as 6.25 to 6.3 when rounding to one digit.
                                            New_row("TBCMH") = Math.Round(.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.000001, Lam_tron_TBCMH)
                                            Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(CType(New_row("TBCMH"), Double))
                                        End If
                                        New_row("Diem_chu") = Diem_chu
                                        tble.Rows.Add(New_row)
                                    End If
                                End If
                            End With
                        End If
                    End If
                End If
            Next
            ' Same read-only view settings as the other two methods; rows added by code are
            ' unaffected.
            tble.DefaultView.AllowDelete = False
            tble.DefaultView.AllowEdit = False
            tble.DefaultView.AllowNew = False
            Return tble
        End Function
#End Region

    End Class
End Namespace
