' Builds a one-student grade table from the in-memory grade entries (arrDiem) and the subject list
' (dsMonHoc), and writes exam attempts for a class back to storage. The Tim_idx family searches
' arrDiem for a student and subject pair; each variant has its own rule for which match wins. The
' transcript method uses Tim_idx_Diem_Max to pick one entry per subject and then fills a row from
' that entry's attempt list. LuuDiemThi and LuuDiemThi_CaiThien call Doc_tham_so_he_thong first,
' then walk every entry whose student appears in the given view, derive a letter and a course
' average, and then delete, update or insert the attempt. The parent grade row is stored before
' its attempt row.
Imports System.Math
Imports TELVILIO.Utilities
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Namespace Bussines
    Partial Public Class Diem_Bussines





        ''' <summary>
        ''' Fills one row per subject in dsMonHoc for which the student has a grade entry. Hoc_ky =
        ''' 0 with an empty Nam_hoc gives every term, using the combined (TongHop) values. Hoc_ky =
        ''' 0 with a year keeps only entries of that year. A nonzero Hoc_ky with a year keeps only
        ''' entries whose attempts fall in that term. A nonzero Hoc_ky with an empty Nam_hoc matches
        ''' none of the three blocks, so the table comes back empty.
        ''' </summary>
        Public Function BangDiemSinhVienToanKhoa_HocKy(ByVal ID_sv As String, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            ' Score columns are typed String, so rounded numbers are stored as text. TBCHT_Ky,
            ' TBCTL_Ky, DiemRL_Ky and STT are never set here and stay DBNull in every row.
            Dim dtBangDiem As New DataTable
            dtBangDiem.Columns.Add("ID_mon", GetType(Integer))
            dtBangDiem.Columns.Add("Ky_hieu", GetType(String))
            dtBangDiem.Columns.Add("Ten_mon", GetType(String))
            dtBangDiem.Columns.Add("So_hoc_trinh", GetType(Integer))
            dtBangDiem.Columns.Add("TBCMH", GetType(String))
            dtBangDiem.Columns.Add("TBCMH_2Lan", GetType(String))
            dtBangDiem.Columns.Add("TBCMH4_2Lan", GetType(String))
            dtBangDiem.Columns.Add("TBCMH_2Lan_DiemChu", GetType(String))
            dtBangDiem.Columns.Add("TBCMH1", GetType(String))
            dtBangDiem.Columns.Add("Diem_chu", GetType(String))
            dtBangDiem.Columns.Add("Hoc_ky", GetType(String))
            dtBangDiem.Columns.Add("Nam_hoc", GetType(String)) 'Nam hoc
            dtBangDiem.Columns.Add("TBCHT_Ky", GetType(Double)) 'TBC hoc tap
            dtBangDiem.Columns.Add("TBCTL_Ky", GetType(Double)) 'TBC tich luy
            dtBangDiem.Columns.Add("DiemRL_Ky", GetType(Double))
            dtBangDiem.Columns.Add("STT", GetType(String))
            ' Called before the loop, ahead of every use of Lam_tron_TBCMH.
            Doc_tham_so_he_thong()
            Dim ID_mon As Integer
            Dim idx_diem As Integer
            Dim Diem_chu As String
            For i As Integer = 0 To dsMonHoc.Count - 1
                ID_mon = CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon
                ' Picks the student's entry with the highest TBCMH10_max for this subject; -1
                ' means none, and the subject is then skipped.
                idx_diem = Tim_idx_Diem_Max(ID_sv, ID_mon)
                ' Find below needs the view sorted on ID_mon. The table grows inside the loop, so
                ' the sort is set again before each lookup.
                dtBangDiem.DefaultView.Sort = "ID_mon"
                If idx_diem >= 0 Then
                    ' A subject already in the table is skipped, so an ID_mon repeated in dsMonHoc
                    ' yields one row.
                    If dtBangDiem.DefaultView.Find(ID_mon) < 0 Then
                        If ID_mon = 144 And ID_sv = 458131 Then
                            ID_mon = 144
                        End If
                        ' The three blocks test mutually exclusive conditions on Hoc_ky and
                        ' Nam_hoc. The GoTo labels only jump past the rest of a block, and at most
                        ' one block adds a row per subject.
                        If Hoc_ky = 0 And Nam_hoc = "" Then
                            Dim TELVILIODiem As TELVILIODiem = arrDiem(idx_diem)
                            ' An entry not counted toward the accumulated total (Tinh_tich_luy
                            ' False) whose subject has Nhom_tu_chon above 100 is left out of the
                            ' table.
                            If TELVILIODiem.Tinh_tich_luy = False And dsMonHoc(i).Nhom_tu_chon > 100 Then GoTo tt

                            ' This letter is the fallback. It is replaced below by converting the
                            ' rounded TBCMH whenever the combined maximum is not negative.
                            Diem_chu = TELVILIODiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0)
                            Dim r As DataRow = dtBangDiem.NewRow
                            r("ID_mon") = CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon
                            r("Ky_hieu") = CType(dsMonHoc(i), TELVILIOMonHoc).Ky_hieu
                            r("Ten_mon") = CType(dsMonHoc(i), TELVILIOMonHoc).Ten_mon
                            r("So_hoc_trinh") = dsMonHoc(i).So_hoc_trinh
                            ' Adding 0.00001 before Round pushes exact midpoints upward, because
                            ' Math.Round defaults to round-half-to-even. For example, Round(8.25,
                            ' 1) gives 8.2, but Round(8.25001, 1) gives 8.3. TBCMH below takes the
                            ' same nudge, so the two columns agree.
                            r("TBCMH_2Lan") = Round(TELVILIODiem.dsDiemThi.TBCMH_max_TongHop(0, "", 0) + 0.00001, Lam_tron_TBCMH)
                            r("TBCMH_2Lan_DiemChu") = TELVILIODiem.dsDiemThi.Diem_chu_max_TongHop(0, "", 0)
                            r("TBCMH4_2Lan") = TELVILIODiem.dsDiemThi.Diem_so_max_TongHop(0)
                            ' TBCMH1 holds the lowest combined average, so it sits next to the
                            ' highest one in TBCMH_2Lan.
                            r("TBCMH1") = Round(TELVILIODiem.dsDiemThi.TBCMH_min_TongHop() + 0.00001, Lam_tron_TBCMH)
                            ' Term and year shown for the row come from the first attempt in
                            ' dsDiemThi, not from the attempt that gave the maximum.
                            r("Hoc_ky") = TELVILIODiem.dsDiemThi(0).Hoc_ky_thi
                            r("Nam_hoc") = TELVILIODiem.dsDiemThi(0).Nam_hoc_thi
                            ' A negative maximum leaves TBCMH as DBNull. Diem_chu then keeps the
                            ' letter from Diem_chu_max_TongHop.
                            If TELVILIODiem.dsDiemThi.TBCMH_max_TongHop(0, "", 0) >= 0 Then
                                r("TBCMH") = Round(TELVILIODiem.dsDiemThi.TBCMH_max_TongHop(0, "", 0) + 0.00001, Lam_tron_TBCMH)
                                Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(r("TBCMH"))
                            End If
                            r("Diem_chu") = Diem_chu
                            dtBangDiem.Rows.Add(r)
                        End If

' Reached either by falling through the first block or by its skip jump; this block only acts when
' a year is given without a term.
tt:
                        If Hoc_ky = 0 And Nam_hoc <> "" Then
                            Dim TELVILIODiem As TELVILIODiem = arrDiem(idx_diem)
                            If TELVILIODiem.Tinh_tich_luy = False And dsMonHoc(i).Nhom_tu_chon > 100 Then GoTo tt1

                            ' Matches on the entry's own Nam_hoc, not on the years of its
                            ' individual attempts.
                            If TELVILIODiem.Nam_hoc = Nam_hoc Then
                                Diem_chu = TELVILIODiem.dsDiemThi.Diem_chu_max(0, "")
                                Dim r As DataRow = dtBangDiem.NewRow
                                r("ID_mon") = CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon
                                r("Ky_hieu") = CType(dsMonHoc(i), TELVILIOMonHoc).Ky_hieu
                                r("Ten_mon") = CType(dsMonHoc(i), TELVILIOMonHoc).Ten_mon
                                r("So_hoc_trinh") = dsMonHoc(i).So_hoc_trinh
                                ' First-attempt average, taken in the term and year of the first
                                ' stored attempt, with no midpoint nudge before Round.
                                r("TBCMH1") = Round(TELVILIODiem.dsDiemThi.TBCMH_lan(1, TELVILIODiem.dsDiemThi(0).Hoc_ky_thi, TELVILIODiem.dsDiemThi(0).Nam_hoc_thi, False), Lam_tron_TBCMH)
                                ' Hoc_ky is 0 here, so TBCMH_max is asked for the whole year
                                ' given.
                                r("TBCMH_2Lan") = Round(TELVILIODiem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                r("TBCMH_2Lan_DiemChu") = TELVILIODiem.dsDiemThi.Diem_chu_max(0, "")
                                r("TBCMH4_2Lan") = TELVILIODiem.dsDiemThi.Diem_so_max(0, "")
                                r("Hoc_ky") = TELVILIODiem.dsDiemThi(0).Hoc_ky_thi
                                r("Nam_hoc") = TELVILIODiem.dsDiemThi(0).Nam_hoc_thi
                                If TELVILIODiem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) >= 0 Then
                                    r("TBCMH") = Round(TELVILIODiem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                    Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(r("TBCMH"))
                                End If
                                r("Diem_chu") = Diem_chu
                                dtBangDiem.Rows.Add(r)
                            End If
                        End If

tt1:
                        ' Term mode. The row is kept only when the attempt list reports the
                        ' requested term and year as the ones under consideration.
                        If Hoc_ky <> 0 And Nam_hoc <> "" Then
                            Dim TELVILIODiem As TELVILIODiem = arrDiem(idx_diem)
                            If TELVILIODiem.Tinh_tich_luy = False And dsMonHoc(i).Nhom_tu_chon > 100 Then GoTo tt2

                            If TELVILIODiem.dsDiemThi.Nam_hoc_xet(Hoc_ky, Nam_hoc) = Nam_hoc And TELVILIODiem.dsDiemThi.Hoc_ky_xet(Hoc_ky, Nam_hoc) = Hoc_ky Then
                                Diem_chu = TELVILIODiem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                                Dim r As DataRow = dtBangDiem.NewRow
                                r("ID_mon") = CType(dsMonHoc(i), TELVILIOMonHoc).ID_mon
                                r("Ky_hieu") = CType(dsMonHoc(i), TELVILIOMonHoc).Ky_hieu
                                r("Ten_mon") = CType(dsMonHoc(i), TELVILIOMonHoc).Ten_mon
                                r("So_hoc_trinh") = dsMonHoc(i).So_hoc_trinh
                                ' Unlike the year block, the first-attempt average here is taken
                                ' in the requested term rather than the first attempt's term.
                                r("TBCMH1") = Round(TELVILIODiem.dsDiemThi.TBCMH_lan(1, Hoc_ky, Nam_hoc, False), Lam_tron_TBCMH)
                                r("TBCMH_2Lan") = Round(TELVILIODiem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                r("TBCMH_2Lan_DiemChu") = TELVILIODiem.dsDiemThi.Diem_chu_max(Hoc_ky, Nam_hoc)
                                r("TBCMH4_2Lan") = TELVILIODiem.dsDiemThi.Diem_so_max(Hoc_ky, Nam_hoc)
                                r("Hoc_ky") = TELVILIODiem.dsDiemThi(0).Hoc_ky_thi
                                r("Nam_hoc") = TELVILIODiem.dsDiemThi(0).Nam_hoc_thi
                                If TELVILIODiem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) >= 0 Then
                                    r("TBCMH") = Round(TELVILIODiem.dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) + 0.00001, Lam_tron_TBCMH)
                                    Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(r("TBCMH"))
                                End If
                                r("Diem_chu") = Diem_chu
                                dtBangDiem.Rows.Add(r)
                            End If
                        End If

                    End If
' Target for subjects skipped as optional non-accumulating ones in term mode.
tt2:
                End If
            Next

            ' Only the default view is locked against edits; rows of dtBangDiem can still be changed
            ' directly.
            dtBangDiem.DefaultView.AllowDelete = False
            dtBangDiem.DefaultView.AllowEdit = False
            dtBangDiem.DefaultView.AllowNew = False
            Return dtBangDiem

        End Function
        ''' <summary>
        ''' Joins the letters of attempts 1 to Count with "-", for example "D-B". An empty attempt
        ''' list returns "".
        ''' </summary>
        Private Function DiemHienThiTinChi(ByVal TELVILIODiem As TELVILIODiem) As String
            Dim ss As String = ""
            ' Attempt numbers run from 1, and each letter is asked for in the term and year held
            ' on dsDiemThi itself.
            For i As Integer = 1 To TELVILIODiem.dsDiemThi.Count
                ss = ss & TELVILIODiem.dsDiemThi.Diem_chu_lan(i, TELVILIODiem.dsDiemThi.Hoc_ky_thi, TELVILIODiem.dsDiemThi.Nam_hoc_thi, False).ToString & "-"
            Next
            If ss <> "" Then
                ' Drops the trailing "-" left by the loop, so "D-B-" becomes "D-B".
                ss = Left(ss, Len(ss) - 1)
            End If
            Return ss
        End Function

        ''' <summary>
        ''' Returns the index of the first entry with both this student and this subject, or -1.
        ''' Later duplicates are never reached.
        ''' </summary>
        Public Function Tim_idx(ByVal ID_sv As String, ByVal ID_mon As Integer) As Integer
            Dim i As Integer
            For i = 0 To arrDiem.Count - 1
                If CType(arrDiem(i), TELVILIODiem).ID_sv = ID_sv And CType(arrDiem(i), TELVILIODiem).ID_mon = ID_mon Then
                    Return i
                End If
            Next
            Return -1
        End Function


        ''' <summary>
        ''' Stops at the first matching entry whose TBCMH10_max for the term is above -1. For
        ''' entries scoring 5.0 and then 8.0, it returns the 5.0 one.
        ''' </summary>
        Public Function Tim_idx_ky(ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
            Dim i As Integer
            Dim Diem_Max As Double
            Diem_Max = -1
            For i = 0 To arrDiem.Count - 1
                If CType(arrDiem(i), TELVILIODiem).ID_sv = ID_sv And CType(arrDiem(i), TELVILIODiem).ID_mon = ID_mon Then
                    ' Diem_Max is still -1 when this test passes, because the method returns
                    ' straight after setting it.
                    If CType(arrDiem(i), TELVILIODiem).dsDiemThi.TBCMH10_max(Hoc_ky, Nam_hoc) > Diem_Max Then
                        Diem_Max = CType(arrDiem(i), TELVILIODiem).dsDiemThi.TBCMH10_max(Hoc_ky, Nam_hoc)
                        Return i
                    End If
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Returns the first match already stored (ID_diem above 0). A pair that has only unsaved
        ''' entries gives -1.
        ''' </summary>
        Public Function Tim_idx_hoc_ky(ByVal ID_sv As String, ByVal ID_mon As Integer) As Integer
            Dim i As Integer
            Dim Diem_Max As Double
            Diem_Max = -1
            For i = 0 To arrDiem.Count - 1
                If CType(arrDiem(i), TELVILIODiem).ID_sv = ID_sv And CType(arrDiem(i), TELVILIODiem).ID_mon = ID_mon Then
                    If CType(arrDiem(i), TELVILIODiem).ID_diem > 0 Then
                        Return i
                    End If
                End If
            Next
            Return -1
        End Function


        ''' <summary>
        ''' Needs both a stored entry and at least one attempt taken in exactly the given Hoc_ky and
        ''' Nam_hoc. The inner loop just checks for such an attempt.
        ''' </summary>
        Public Function Tim_idx_hoc_ky_XetLenLop(ByVal ID_sv As String, ByVal ID_mon As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As Integer
            Dim i As Integer
            Dim Diem_Max As Double
            Diem_Max = -1
            For i = 0 To arrDiem.Count - 1
                If CType(arrDiem(i), TELVILIODiem).ID_sv = ID_sv And CType(arrDiem(i), TELVILIODiem).ID_mon = ID_mon Then
                    For j As Integer = 0 To CType(arrDiem(i), TELVILIODiem).dsDiemThi.Count - 1
                        If CType(arrDiem(i), TELVILIODiem).dsDiemThi(j).Hoc_ky_thi = Hoc_ky And CType(arrDiem(i), TELVILIODiem).dsDiemThi(j).Nam_hoc_thi = Nam_hoc Then
                            If CType(arrDiem(i), TELVILIODiem).ID_diem > 0 Then
                                Return i
                            End If
                        End If
                    Next
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Scans every entry and keeps the highest TBCMH10_max. Because the test is strict, ties
        ''' keep the earlier index. For 6.5 at index 2 and 8.0 at index 5, it returns 5. Entries
        ''' whose maximum is -1 or lower are never chosen.
        ''' </summary>
        Public Function Tim_idx_Diem_Max(ByVal ID_sv As String, ByVal ID_mon As Integer) As Integer
            Dim i As Integer
            Dim Diem_Max As Double = -1
            Dim idx As Integer = -1
            For i = 0 To arrDiem.Count - 1
                If CType(arrDiem(i), TELVILIODiem).ID_sv = ID_sv And CType(arrDiem(i), TELVILIODiem).ID_mon = ID_mon Then
                    ' The starting value of -1 lets a maximum of exactly 0 still be selected.
                    If CType(arrDiem(i), TELVILIODiem).dsDiemThi.TBCMH10_max > Diem_Max Then
                        Diem_Max = CType(arrDiem(i), TELVILIODiem).dsDiemThi.TBCMH10_max
                        idx = i
                    End If
                End If
            Next
            Return idx
        End Function

        ''' <summary>
        ''' Hoc_ky and Nam_hoc are fixed locals that match the starting Hoc_ky_Max and Nam_hoc_Max.
        ''' A match passing the Diem_TBCMH_max_KyNam test therefore lands in the same-term branch,
        ''' and the highest TBCMH_max above 0 wins.
        ''' </summary>
        Public Function Tim_idx_Diem_Max_Old(ByVal ID_sv As String, ByVal ID_mon As Integer) As Integer
            Dim i As Integer
            Dim Diem_Max As Double = 0
            Dim Hoc_ky_Max As Integer = 0
            Dim Nam_hoc_Max As String = "2000-2001"
            Dim Hoc_ky As Integer = 0
            Dim Nam_hoc As String = "2000-2001"
            Dim idx As Integer = -1
            If CType(ID_sv, Double) = 57581 And ID_mon = 4 Then ID_sv = (57581 And ID_mon = 4)
            For i = 0 To arrDiem.Count - 1
                If CType(arrDiem(i), TELVILIODiem).ID_sv = ID_sv And CType(arrDiem(i), TELVILIODiem).ID_mon = ID_mon Then
                    ' Only entries for which Diem_TBCMH_max_KyNam returns 0 for the fixed term
                    ' take part in the comparison.
                    If CType(arrDiem(i), TELVILIODiem).dsDiemThi.Diem_TBCMH_max_KyNam(Hoc_ky, Nam_hoc) = 0 Then
                        If Nam_hoc = Nam_hoc_Max Then
                            If Hoc_ky > Hoc_ky_Max Then ' to hon ky
                                Hoc_ky_Max = Hoc_ky
                                Nam_hoc_Max = Nam_hoc
                                Diem_Max = CType(arrDiem(i), TELVILIODiem).dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc)
                                idx = i
                            ElseIf Hoc_ky = Hoc_ky_Max Then 'cung hoc ky
                                Hoc_ky_Max = Hoc_ky
                                Nam_hoc_Max = Nam_hoc
                                If CType(arrDiem(i), TELVILIODiem).dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc) > Diem_Max Then
                                    Diem_Max = CType(arrDiem(i), TELVILIODiem).dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc)
                                    idx = i
                                End If
                            End If
                        ElseIf Nam_hoc > Nam_hoc_Max Then
                            Hoc_ky_Max = Hoc_ky
                            Nam_hoc_Max = Nam_hoc
                            Diem_Max = CType(arrDiem(i), TELVILIODiem).dsDiemThi.TBCMH_max(Hoc_ky, Nam_hoc)
                            idx = i
                        End If
                    End If
                End If
            Next
            Return idx

        End Function

        ''' <summary>
        ''' The result is a row index in the certificate's subject list from the data layer, not an
        ''' index into arrDiem. The list is read again on every call.
        ''' </summary>
        Public Function Tim_idx_MonChungChi(ByVal ID_mon As Integer, ByVal ID_dt As Integer, ByVal ID_chung_chi As Integer) As Integer
            Dim i As Integer
            Dim objDiem_DataAccess As New Diem_DataAccess
            Dim dt As DataTable
            dt = objDiem_DataAccess.LoaLoaiChungChi_DSMon(ID_dt, ID_chung_chi)
            For i = 0 To dt.Rows.Count - 1
                ' Compares the stored ID_mon value with the argument through late-bound equality,
                ' and the first matching row wins.
                If dt.Rows(i)("ID_mon") = ID_mon Then
                    Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Ignores the student, so with several students loaded it returns the first entry of any
        ''' student for this subject.
        ''' </summary>
        Function Tim_idx(ByVal ID_mon As Integer) As Integer
            Dim i As Integer
            For i = 0 To arrDiem.Count - 1
                If CType(arrDiem(i), TELVILIODiem).ID_mon = ID_mon Then Return i
            Next
            Return -1
        End Function


        ''' <summary>
        ''' Saves attempt Lan_thi in the given term for every loaded entry whose student has rows in
        ''' dv. Each attempt is found or created, gets its letter and course average, and is then
        ''' removed, updated or inserted in storage. Ky_phu selects the supplementary-term attempt.
        ''' Mon_chung_chi switches to certificate rounding.
        ''' </summary>
        Public Sub LuuDiemThi(ByVal Lan_thi As Integer, ByVal Hoc_ky_thi As Integer, ByVal Nam_hoc_Thi As String, ByVal dv As DataView, Ky_phu As Boolean, Mon_chung_chi As Boolean)
            Try
                Doc_tham_so_he_thong()
                For i As Integer = 0 To arrDiem.Count - 1
                    Dim ID_diem As Integer
                    Dim TELVILIODiem As New TELVILIODiem
                    Dim dsDiemThi As New TELVILIODiemThi
                    TELVILIODiem = arrDiem(i)
                    ' ID_sv is placed into the filter unquoted, so it is compared as a number. The
                    ' filter stays set to the last student after the loop.
                    dv.RowFilter = "ID_sv=" & TELVILIODiem.ID_sv
                    If dv.Count > 0 Then ' neu co diem thi
                        If CType(TELVILIODiem.ID_sv, Double) = 17462 Then TELVILIODiem.ID_sv = 17462
                        ' The stored entry for this attempt is reused when found. Otherwise a new
                        ' entry of the Ky_phu term is started with Diem_thi = -1, meaning no score yet.
                        Dim idx_diem_thi As Integer = TELVILIODiem.dsDiemThi.idx_diem_thi(Hoc_ky_thi, Nam_hoc_Thi, Lan_thi, Ky_phu)
                        If idx_diem_thi >= 0 Then
                            dsDiemThi = TELVILIODiem.dsDiemThi(idx_diem_thi)
                        Else
                            dsDiemThi.Lan_thi = Lan_thi
                            dsDiemThi.Ky_phu = Ky_phu
                            dsDiemThi.Diem_thi = -1
                        End If
                        ' The parent row is inserted first so that ID_diem exists as a key before any
                        ' exam row refers to it.
                        If TELVILIODiem.ID_diem <= 0 Then ' kiem tra thong tin neu chua co
                            ID_diem = ThemMoi_TELVILIODiem(TELVILIODiem)
                            TELVILIODiem.ID_diem = ID_diem
                        Else
                            ID_diem = TELVILIODiem.ID_diem
                        End If
                        ' With no component scores and no attempts nothing is written, but a
                        ' parent row created just above stays stored.
                        If TELVILIODiem.dsDiemThanhPhan.Count = 0 And TELVILIODiem.dsDiemThi.Count = 0 Then
                        Else  ' ton tai bang diem
                            Dim Diem_chu As String
                            Diem_chu = DiemChu(TELVILIODiem, dsThanhPhanDiem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, Ky_phu, Mon_chung_chi)
                            If Diem_chu = "X" Or Diem_chu = "I" Then
                                dsDiemThi.Ghi_chu = Diem_chu
                            ElseIf Diem_chu = "K" Then
                                dsDiemThi.Ghi_chu = Diem_chu
                                dsDiemThi.Diem_chu = "F"
                            Else
                                dsDiemThi.Diem_chu = Diem_chu
                                ' A K, VC, B or NC note set earlier survives a normal letter, and
                                ' the branches below act on it.
                                If dsDiemThi.Ghi_chu = "X" Or dsDiemThi.Ghi_chu = "I" Then
                                    dsDiemThi.Ghi_chu = ""
                                End If
                            End If
                            Dim TongKetLan As Double = 0
                            ' For VC or B notes the raw exam score is used as the course average,
                            ' with no rounding.
                            If dsDiemThi.Ghi_chu = "VC" Or dsDiemThi.Ghi_chu = "B" Then
                                TongKetLan = dsDiemThi.Diem_thi
                            ElseIf dsDiemThi.Ghi_chu = "K" Or dsDiemThi.Ghi_chu = "X" Then
                                ' A K or X note carried from before, with a normal letter now, is
                                ' replaced by a computed average and the note is cleared. A fresh
                                ' K or X forces score 0, letter F and average 0.
                                If Diem_chu <> "K" And Diem_chu <> "X" Then
                                    If Mon_chung_chi Then 'diem chung chi
                                        TongKetLan = Round(Tinh_TBCHP(TELVILIODiem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_phu), Lam_tron_TBCMH_Chung_chi)
                                    Else
                                        TongKetLan = Round(Tinh_TBCHP(TELVILIODiem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_phu), Lam_tron_TBCMH)
                                    End If
                                    dsDiemThi.Ghi_chu = ""
                                Else
                                    dsDiemThi.Diem_thi = 0 ' sua lai
                                    dsDiemThi.Diem_chu = "F" ' sua lai
                                    TongKetLan = 0
                                End If
                            ElseIf dsDiemThi.Ghi_chu = "NC" Then
                                If Mon_chung_chi Then 'diem chung chi
                                    TongKetLan = Round(TinhTBCMH_CaiThien(TELVILIODiem, Lan_thi, TELVILIODiem.Hoc_ky, TELVILIODiem.Nam_hoc), Lam_tron_TBCMH_Chung_chi)
                                Else
                                    TongKetLan = Round(TinhTBCMH_CaiThien(TELVILIODiem, Lan_thi, TELVILIODiem.Hoc_ky, TELVILIODiem.Nam_hoc), Lam_tron_TBCMH)
                                End If
                                Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(TongKetLan)
                                dsDiemThi.Diem_chu = Diem_chu
                            Else
                                If Mon_chung_chi Then 'diem chung chi
                                    TongKetLan = Round(Tinh_TBCHP(TELVILIODiem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_phu), Lam_tron_TBCMH_Chung_chi)
                                Else
                                    TongKetLan = Round(Tinh_TBCHP(TELVILIODiem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsThanhPhanDiem, Ky_phu), Lam_tron_TBCMH)
                                End If
                            End If
                            ' The attempt is stamped with the exam term here, so a newly created
                            ' attempt carries the parameters passed in.
                            dsDiemThi.TBCMH = TongKetLan
                            dsDiemThi.Hoc_ky_thi = Hoc_ky_thi
                            dsDiemThi.Nam_hoc_thi = Nam_hoc_Thi
                            ' A new attempt with no letter, no note and score still -1 means
                            ' nothing was entered, so any stored copy is deleted instead of saved.
                            If dsDiemThi.Diem_chu = "" And dsDiemThi.Diem_thi = -1 And dsDiemThi.Ghi_chu = "" Then
                                Xoa_TELVILIODiemThi(ID_diem, Hoc_ky_thi, Nam_hoc_Thi, Lan_thi, dsDiemThi.Ky_phu)
                            Else
                                ' Existing attempts are updated only while the attempt list is
                                ' unlocked (Locked = 0). Missing attempts are inserted even when
                                ' it is locked.
                                If CheckExist_svDiemThi(ID_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_Thi, dsDiemThi.Ky_phu) > 0 Then
                                    If TELVILIODiem.dsDiemThi.Locked = 0 Then
                                        CapNhat_TELVILIODiemThi(dsDiemThi, ID_diem, Lan_thi)
                                    End If
                                Else
                                    ThemMoi_TELVILIODiemThi(ID_diem, dsDiemThi)
                                End If
                            End If
                        End If

                    End If
                Next
            Catch Exp As Exception
                ' Any failure stops the loop and is passed to the caller. Entries already
                ' processed keep what was written for them.
                Throw Exp
            End Try
        End Sub

        ''' <summary>
        ''' Improvement-exam variant of LuuDiemThi that takes the term from each entry's own Hoc_ky
        ''' and Nam_hoc rather than from parameters. It skips the lock check when updating.
        ''' Mon_chung_chi only reaches DiemChu, and averages always use Lam_tron_TBCMH.
        ''' </summary>
        Public Sub LuuDiemThi_CaiThien(ByVal Lan_thi As Integer, ByVal dv As DataView, Ky_phu As Boolean, Mon_chung_chi As Boolean)
            Try
                Doc_tham_so_he_thong()
                For i As Integer = 0 To arrDiem.Count - 1
                    Dim ID_diem As Integer
                    Dim TELVILIODiem As New TELVILIODiem
                    Dim dsDiemThi As New TELVILIODiemThi
                    TELVILIODiem = arrDiem(i)
                    ' Same numeric ID_sv filter as LuuDiemThi; the view keeps the last student's
                    ' filter afterwards.
                    dv.RowFilter = "ID_sv=" & TELVILIODiem.ID_sv
                    If dv.Count > 0 Then ' neu co diem thi
                        ' The attempt is looked up in the entry's own term, so entries from
                        ' different terms can be handled in one call.
                        Dim idx_diem_thi As Integer = TELVILIODiem.dsDiemThi.idx_diem_thi(TELVILIODiem.Hoc_ky, TELVILIODiem.Nam_hoc, Lan_thi, Ky_phu)
                        If idx_diem_thi >= 0 Then
                            dsDiemThi = TELVILIODiem.dsDiemThi(idx_diem_thi)
                        Else
                            dsDiemThi.Lan_thi = Lan_thi
                            dsDiemThi.Ky_phu = Ky_phu
                            dsDiemThi.Diem_thi = -1
                        End If
                        If TELVILIODiem.ID_diem <= 0 Then ' kiem tra thong tin neu chua co
                            ID_diem = ThemMoi_TELVILIODiem(TELVILIODiem)
                            TELVILIODiem.ID_diem = ID_diem
                        Else
                            ID_diem = TELVILIODiem.ID_diem
                        End If
                        ' A parent with no component scores and no attempts is deleted. If it was
                        ' inserted just above, it is removed again straight away.
                        If TELVILIODiem.dsDiemThanhPhan.Count = 0 And TELVILIODiem.dsDiemThi.Count = 0 Then
                            Xoa_TELVILIODiem(TELVILIODiem.ID_diem)
                        Else  ' ton tai bang diem
                            Dim Diem_chu As String
                            Diem_chu = DiemChu(TELVILIODiem, dsThanhPhanDiem, Lan_thi, TELVILIODiem.Hoc_ky, TELVILIODiem.Nam_hoc, Ky_phu, Mon_chung_chi)
                            If Diem_chu = "X" Or Diem_chu = "I" Then
                                dsDiemThi.Ghi_chu = Diem_chu
                                dsDiemThi.Diem_chu = ""
                            ElseIf Diem_chu = "K" Then
                                dsDiemThi.Ghi_chu = Diem_chu
                                dsDiemThi.Diem_chu = "F"
                            ElseIf Diem_chu = "NC" Then

                            Else
                                dsDiemThi.Diem_chu = Diem_chu
                                If dsDiemThi.Ghi_chu = "X" Or dsDiemThi.Ghi_chu = "I" Then
                                    dsDiemThi.Ghi_chu = ""
                                End If
                            End If

                            Dim TongKetLan As Double = 0
                            If dsDiemThi.Ghi_chu = "VC" Or dsDiemThi.Ghi_chu = "B" Then
                                TongKetLan = dsDiemThi.Diem_thi
                            ElseIf dsDiemThi.Ghi_chu = "K" Then
                                TongKetLan = 0
                            ElseIf dsDiemThi.Ghi_chu = "NC" Then
                                ' The average is already rounded, so the second Round before
                                ' conversion leaves it as it is.
                                TongKetLan = Round(TinhTBCMH_CaiThien(TELVILIODiem, Lan_thi, TELVILIODiem.Hoc_ky, TELVILIODiem.Nam_hoc), Lam_tron_TBCMH)
                                Diem_chu = dsDiemQuyDoi.QuyDoiDiemChu(Round(TongKetLan, Lam_tron_TBCMH))
                                dsDiemThi.Diem_chu = Diem_chu
                            Else
                                ' X notes and plain results both reach this branch and get the
                                ' computed course average.
                                TongKetLan = Round(Tinh_TBCHP(TELVILIODiem, Lan_thi, TELVILIODiem.Hoc_ky, TELVILIODiem.Nam_hoc, dsThanhPhanDiem, Ky_phu), Lam_tron_TBCMH)
                            End If
                            dsDiemThi.TBCMH = TongKetLan
                            ' The entry's own term is copied onto the attempt, so lookup, delete
                            ' and insert all use the same term.
                            dsDiemThi.Hoc_ky_thi = TELVILIODiem.Hoc_ky
                            dsDiemThi.Nam_hoc_thi = TELVILIODiem.Nam_hoc
                            If dsDiemThi.Diem_chu = "" And dsDiemThi.Diem_thi = -1 And dsDiemThi.Ghi_chu = "" Then
                                Xoa_TELVILIODiemThi(ID_diem, TELVILIODiem.Hoc_ky, TELVILIODiem.Nam_hoc, Lan_thi, dsDiemThi.Ky_phu)
                            Else
                                If CheckExist_svDiemThi(ID_diem, Lan_thi, TELVILIODiem.Hoc_ky, TELVILIODiem.Nam_hoc, dsDiemThi.Ky_phu) > 0 Then
                                    ' Existing attempts are overwritten without checking Locked.
                                    CapNhat_TELVILIODiemThi(dsDiemThi, ID_diem, Lan_thi)
                                Else
                                    ThemMoi_TELVILIODiemThi(ID_diem, dsDiemThi)
                                End If
                            End If
                        End If

                    End If
                Next

            Catch Exp As Exception
                Throw Exp
            End Try
        End Sub


    End Class
End Namespace
