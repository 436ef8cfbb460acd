' Decides whether a session sk may be placed on day thu starting at period tiet over a week range
' or a date range, and builds the scheduling grid table. Each check scans the in-memory sessions
' in listSuKien or mlistSuKien and returns either a Vietnamese message for the first conflict
' found or String.Empty when the placement passes. Other checks read shared tables: exam duty in
' mdtLichThi, teacher busy ranges in DictionGvBan, per-day counts in mdtCheckSoluong and shift
' rules in mdtCheckKhoaHoc_CaHoc. Most message checks come in two overloads, one taking week
' numbers and one taking dates, with the same overlap rules. LoadThoiKhoaBieu_SortByMon turns each
' credit class from bllLopTinChi into a grid row and records the classes it keeps in
' mListAddedLopTinChi.
Imports TELVILIO.Objects
Imports TELVILIO.Database
Imports TELVILIOConnect
Namespace Bussines
Partial Public Class ThoiKhoaBieu_SYVEREL
    ''' <summary>
    ''' Runs three checks in order and returns at the first hit: teaching sessions, then exam
    ''' supervision, then declared busy ranges. An empty result means all three passed.
    ''' </summary>
    Public Function isGiaoVienOK_Message(sk As Su_kienModel, ID_cb As String, thu As Integer, tiet As Integer, mTu_ngay As Date, mDen_ngay As Date) As String
        ' A session covers Tiet to Tiet+So_tiet-1 and clashes when it meets any period of tiet to
        ' tiet+sk.So_tiet-1. Date ranges clash when they share at least one day.
        Dim lstSukien As List(Of Su_kienModel) = (From x As Su_kienModel In listSuKien Where x.ID_cb = ID_cb AndAlso x.Thu = thu _
                                   AndAlso Not ((tiet + sk.So_tiet - 1 < x.Tiet) OrElse tiet >= x.Tiet + x.So_tiet) _
                                   AndAlso Not ((x.Den_ngay < mTu_ngay) OrElse x.Tu_ngay > mDen_ngay)).ToList

        ' For example, placing periods 3–4 (tiet 3, So_tiet 2) against an existing session at Tiet
        ' 4 with So_tiet 3 (periods 4–6) gives 4 < 4 false and 3 >= 7 false, so it is a clash.
        If lstSukien.Count > 0 Then Return "Trùng lịch giáo viên"

        'Kiem tra lich thi.Neu giao vien da co lich thi thi khong cho xep
        Dim LichThis As DataRow() = mdtLichThi.Select(String.Format("(ID_cb_coi_thi1 = '{0}' OR ID_cb_coi_thi2 = '{0}') AND Thu = {1} AND Ngay_thi >= #{2}# AND Ngay_thi <= #{3}# AND Tu_tiet <= {4} AND Den_tiet >= {5}",
                                                                    ID_cb, thu, mTu_ngay.ToString("MM-dd-yyyy"), mDen_ngay.ToString("MM-dd-yyyy"), sk.So_tiet + tiet, tiet))
        If LichThis.Count > 0 Then Return "Trùng lịch giáo viên với lịch thi"

        ' Busy ranges are checked only when this flag is on and the teacher has an entry in
        ' DictionGvBan. An entry with a Nothing liPham_vi is skipped.
        If misChoPhepKiemTraTrungLichTheoPhamViBanGiaoVien Then
            If DictionGvBan.ContainsKey(ID_cb) Then
                Dim listPhamVi As New List(Of ThamSoPhamVi)
                listPhamVi = DictionGvBan(ID_cb)
                If listPhamVi.Count > 0 Then
                    ' A range lists its (Thu, Tiet) pairs; one for a phase (isGiai_doan) holds only
                    ' while its dates meet mTu_ngay/mDen_ngay.
                    If listPhamVi.Any(Function(x) Not IsNothing(x.liPham_vi) AndAlso x.liPham_vi.Any(Function(y) y.Thu = thu AndAlso y.Tiet = tiet) _
                                                  AndAlso Not (x.isGiai_doan AndAlso ((x.Den_ngay < mTu_ngay) OrElse x.Tu_ngay > mDen_ngay))) Then Return "Giáo viên đã đăng ký phạm vi bận tại thời điểm này"
                End If
            End If
        End If

        ' Callers treat the empty string as "no conflict".
        Return String.Empty
    End Function
    ''' <summary>
    ''' Unlike isGiaoVienOK_Message, this check asks only whether the starting period tiet falls
    ''' inside an existing session, not the whole span of sk. The overlap test is done on week
    ''' numbers rather than dates.
    ''' </summary>
    Public Function isGiaoVienCoSoOK_Message(sk As Su_kienModel, ID_cb As String, thu As Integer, tiet As Integer, mTu_tuan As Integer, mDen_tuan As Integer) As String
        ' The returned text is a question, so a hit asks the user whether to place anyway.
        Dim lstSukien As List(Of Su_kienModel) = (From x As Su_kienModel In listSuKien Where x.ID_cb = ID_cb AndAlso x.Thu = thu _
                                   AndAlso Not ((tiet < x.Tiet) OrElse tiet >= x.Tiet + x.So_tiet) _
                                   AndAlso Not ((x.Den_tuan < mTu_tuan) OrElse x.Tu_tuan > mDen_tuan)).ToList

        If lstSukien.Count > 0 Then
            ' The anonymous type has a Key property, so Distinct compares campuses by ID_co_so and
            ' each campus appears once. The list is held as Object, so Count and .ID_co_so are
            ' resolved at run time by late binding.
            Dim lstID_co_so As Object = lstSukien.Select(Function(x) New With {Key x.ID_co_so}).Distinct.ToList
            Dim sMsg = " giáo viên đã có lịch ở cơ sở: "
            For i As Integer = 0 To lstID_co_so.Count - 1
                sMsg = sMsg & lstID_co_so(i).ID_co_so & ","
            Next
            ' The list of campuses is built as "A,B," and is joined into one sentence after the
            ' class's own campus sk.ID_co_so.
            Return "Lớp này học tại cơ sở: " & sk.ID_co_so & sMsg & " trong thời điểm này! Bạn vẫn muốn xếp không?"
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' This is the date-based twin of the week overload above. Date ranges clash when they share at
    ''' least one day.
    ''' </summary>
    Public Function isGiaoVienCoSoOK_Message(sk As Su_kienModel, ID_cb As String, thu As Integer, tiet As Integer, mTu_ngay As Date, mDen_ngay As Date) As String
        Dim lstSukien As List(Of Su_kienModel) = (From x As Su_kienModel In listSuKien Where x.ID_cb = ID_cb AndAlso x.Thu = thu _
                                   AndAlso Not ((tiet < x.Tiet) OrElse tiet >= x.Tiet + x.So_tiet) _
                                   AndAlso Not ((x.Den_ngay < mTu_ngay) OrElse x.Tu_ngay > mDen_ngay)).ToList

        If lstSukien.Count > 0 Then
            Dim lstID_co_so As Object = lstSukien.Select(Function(x) New With {Key x.ID_co_so}).Distinct.ToList
            Dim sMsg = " giáo viên đã có lịch ở cơ sở: "
            For i As Integer = 0 To lstID_co_so.Count - 1
                sMsg = sMsg & lstID_co_so(i).ID_co_so & ","
            Next
            Return "Lớp này học tại cơ sở: " & sk.ID_co_so & sMsg & " trong thời điểm này! Bạn vẫn muốn xếp không?"
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' The first pass looks at each student class in sk.ID_lops and reports another credit class
    ''' that also contains that student class and occupies period tiet in an overlapping week range.
    ''' Its message names that class and is returned before the broader check below.
    ''' </summary>
    Public Function isPhamViOK_Message(sk As Su_kienModel, thu As Integer, tiet As Integer, mTu_tuan As Integer, mDen_tuan As Integer) As String
        For Each ID_lop As Integer In sk.ID_lops
            Dim lstSukien As List(Of Su_kienModel) = (From x As Su_kienModel In listSuKien Where x.Thu = thu _
                                       AndAlso x.ID_lop_tc <> sk.ID_lop_tc _
                                       AndAlso x.ID_lops.Contains(ID_lop) _
                                       AndAlso Not ((tiet < x.Tiet) OrElse tiet >= x.Tiet + x.So_tiet) _
                                      AndAlso Not ((x.Den_tuan < mTu_tuan) OrElse x.Tu_tuan > mDen_tuan)).ToList

            If lstSukien.Count > 0 Then
                Return "Lớp tín chỉ " & lstSukien(0).Ten_lop_tc & " được phân phạm vi cùng với " & sk.Ten_lop_tc & ". Hai lớp này không được trùng lịch."
            End If
        Next

        ''kiểm tra trùng lịch buổi còn lại
        Dim my_ID_lop_tc As Integer = sk.ID_lop_tc
        ' This filter has no class or teacher condition. Any session of a different credit class
        ' covering tiet on that day within the week range makes the placement fail.
        Dim lstSukienConLai As List(Of Su_kienModel) = (From x As Su_kienModel In listSuKien Where x.Thu = thu _
                                       AndAlso x.ID_lop_tc <> my_ID_lop_tc _
                                       AndAlso Not ((tiet < x.Tiet) OrElse tiet >= x.Tiet + x.So_tiet) _
                                      AndAlso Not ((x.Den_tuan < mTu_tuan) OrElse x.Tu_tuan > mDen_tuan)).ToList
        If lstSukienConLai.Count > 0 Then
            Return "Trùng lịch học với buổi còn lại."
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' This works like the week overload, but the rule for excluding sessions depends on whether
    ''' the credit class is a practice class, found by looking up sk.ID_lop_tc.
    ''' </summary>
    Public Function isPhamViOK_Message(sk As Su_kienModel, thu As Integer, tiet As Integer, mTu_ngay As Date, mDen_ngay As Date) As String
        For Each ID_lop As Integer In sk.ID_lops
            Dim lstLopTinChi As List(Of LopTinChiModel) = bllLopTinChi.GetListLopTinChi()
            Dim lopTinChi As LopTinChiModel = (From x As LopTinChiModel In lstLopTinChi Where x.ID_lop_tc = sk.ID_lop_tc).FirstOrDefault
            Dim lstSukien As New List(Of Su_kienModel)
            ' For a practice class, only sessions with both the same ID_lop_tc and the same
            ' ID_lop_lt are excluded. Other groups of the same credit class under a different
            ' ID_lop_lt therefore count as clashes.
            If lopTinChi.isThuc_hanh Then
                lstSukien = (From x As Su_kienModel In listSuKien Where x.Thu = thu _
                                       AndAlso Not (x.ID_lop_tc = sk.ID_lop_tc AndAlso x.ID_lop_lt = sk.ID_lop_lt) _
                                       AndAlso x.ID_lops.Contains(ID_lop) _
                                       AndAlso Not ((tiet < x.Tiet) OrElse tiet >= x.Tiet + x.So_tiet) _
                                      AndAlso Not ((x.Den_ngay < mTu_ngay) OrElse x.Tu_ngay > mDen_ngay)).ToList
            Else
                ' For a theory class, every session of the same credit class is excluded.
                lstSukien = (From x As Su_kienModel In listSuKien Where x.Thu = thu _
                                       AndAlso x.ID_lop_tc <> sk.ID_lop_tc _
                                       AndAlso x.ID_lops.Contains(ID_lop) _
                                       AndAlso Not ((tiet < x.Tiet) OrElse tiet >= x.Tiet + x.So_tiet) _
                                      AndAlso Not ((x.Den_ngay < mTu_ngay) OrElse x.Tu_ngay > mDen_ngay)).ToList
            End If

            If lstSukien.Count > 0 Then
                Return "Lớp tín chỉ " & lstSukien(0).Ten_lop_tc & " được phân phạm vi cùng với " & sk.Ten_lop_tc & ". Hai lớp này không được trùng lịch."
            End If
        Next

        ''kiểm tra trùng lịch buổi còn lại
        Dim my_ID_lop_tc As Integer = sk.ID_lop_tc
        ' As in the week overload, any session of another credit class covering tiet in the date
        ' range is rejected, whatever its student classes.
        Dim lstSukienConLai As List(Of Su_kienModel) = (From x As Su_kienModel In listSuKien Where x.Thu = thu _
                                       AndAlso x.ID_lop_tc <> my_ID_lop_tc _
                                       AndAlso Not ((tiet < x.Tiet) OrElse tiet >= x.Tiet + x.So_tiet) _
                                      AndAlso Not ((x.Den_ngay < mTu_ngay) OrElse x.Tu_ngay > mDen_ngay)).ToList
        If lstSukienConLai.Count > 0 Then
            Return "Trùng lịch học với buổi còn lại."
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Collects, without duplicates, every credit class that shares at least one ID_dt with sk. It
    ''' then fails if any of their sessions in mlistSuKien on day thu overlaps periods tiet to
    ''' tiet+So_tiet-1. No week or date filter is applied.
    ''' </summary>
    Public Function isChuongTrinhDaoTaoOK(sk As Su_kienModel, thu As Integer, tiet As Integer) As Boolean
        Dim lstID_lop_tc As New List(Of Integer)
        For Each ID_dt In sk.ID_dts
            Dim lstLopTC As List(Of Integer) = (From x As LopTinChiModel In bllLopTinChi.GetListLopTinChi Where x.ID_dts.Exists(Function(y) y = ID_dt) Select x.ID_lop_tc).ToList
            For Each ID As Integer In lstLopTC
                If Not lstID_lop_tc.Contains(ID) Then
                    lstID_lop_tc.Add(ID)
                End If
            Next
        Next

        Dim list As List(Of Su_kienModel) = (From x As Su_kienModel In mlistSuKien Where lstID_lop_tc.Contains(x.ID_lop_tc)).ToList
        For Each item As Su_kienModel In list
            If item.Thu = thu And tiet <= (item.Tiet + item.So_tiet - 1) And (tiet + sk.So_tiet - 1) >= item.Tiet Then
                Return False
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Passes when the teacher has nothing else on day thu, or when some session sits directly next
    ''' to sk. For example, with tiet 3 and So_tiet 2, a session starting at period 5 qualifies, and
    ''' so does one at Tiet 1 with So_tiet 2, which ends just before period 3.
    ''' </summary>
    Private Function isLienNhau(sk As Su_kienModel, ID_cb As String, thu As Integer, tiet As Integer) As Boolean
        Dim list As List(Of Su_kienModel) = (From x In mlistSuKien Where x.ID_cb = ID_cb AndAlso x.Thu = thu).ToList
        If list.Count = 0 Then Return True
        For Each itm As Su_kienModel In list
            If itm.Tiet = tiet + sk.So_tiet Then
                Return True
            ElseIf (itm.Tiet + itm.So_tiet = tiet) Then
                Return True
            End If
        Next
        Return False
    End Function
    Private Function isSoLuongMinOK(thu As Integer) As Boolean
        ' Sorting the shared DefaultView ascending by So_luong puts the least-loaded day first.
        ' The check passes only if thu is that day, and fails when the table is empty. The sort
        ' stays on the view after return.
        Dim dv As DataView = mdtCheckSoluong.DefaultView
        dv.Sort = "So_luong"

        If dv.Count > 0 Then
            If dv(0)("Thu") = thu Then Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Each ID_dt uses the Ca_hoc of its first matching row. Morning allows periods 1–4, afternoon
    ''' 5–9 and evening 10–14. Only the starting period tiet is tested. An ID_dt with no row passes,
    ''' and the RowFilter is left set on the shared view.
    ''' </summary>
    Private Function isKhoaHoc_CaHocOK(ID_dts As List(Of Integer), tiet As Integer) As Boolean
        Dim dv As DataView = mdtCheckKhoaHoc_CaHoc.DefaultView
        For Each ID_dt As Integer In ID_dts
            dv.RowFilter = "ID_dt=" & ID_dt
            If dv.Count > 0 Then
                Dim cahoc As Integer = dv(0)("Ca_hoc")
                If cahoc = eCA_HOC.SANG And tiet > 4 Then Return False
                If cahoc = eCA_HOC.CHIEU And (tiet <= 4 Or tiet > 9) Then Return False
                If cahoc = eCA_HOC.TOI And (tiet <= 9 Or tiet > 14) Then Return False

            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Returns True for every input.
    ''' </summary>
    Private Function isKhoaHocHocLaiOK(sk As Su_kienModel, thu As Integer, tiet As Integer) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' dsID_lops is a comma-separated list of student class IDs. The default "0" keeps every credit
    ''' class.
    ''' </summary>
    Public Function LoadThoiKhoaBieu_SortByMon(Optional dsID_lops As String = "0") As DataTable
        Try


            ' This is reset on every call, so afterwards it holds exactly the credit classes whose
            ' rows were added to the table.
            mListAddedLopTinChi = New List(Of LopTinChiModel)
            ' dmBomon is joined with an inner join, so subjects without a department are absent
            ' here. Their rows keep ID_bm 0 and empty Bo_mon and Ten_khoa below.
            Dim dtMonHoc As DataTable = Connect.SelectTable("Select m.ID_mon,ISNULL(m.ID_bm,0) AS ID_bm,bm.Bo_mon,k.Ten_khoa,ISNULL(k.ID_khoa,0) AS ID_khoa " & vbCrLf & _
                                    "FROM dmMonHoc m JOIN dmBomon bm ON m.ID_bm= bm.ID_bm " & vbCrLf & _
                                    "LEFT JOIN dmKhoa k ON k.ID_khoa = bm.ID_khoa", False, CacheConnect.CacheExpiryTime.FiveMinutes)

            Dim dtLopSV As DataTable = Connect.SelectTable("Select ID_lop,ID_dt,Ten_lop FROM STU_Lop ORDER BY Ten_lop", False, CacheConnect.CacheExpiryTime.FiveMinutes)
            Dim dtLopTc As New DataTable
            Dim iSoSuKienDaXep As Integer = (From x As Su_kienModel In mlistSuKien Where x.isXep And x.Tu_tuan <= mTuan_thu And x.Den_tuan >= mTuan_thu).Count
            dtLopTc.Columns.Add("ID_mon", GetType(Integer))
            dtLopTc.Columns.Add("ID_khoa", GetType(Integer))
            dtLopTc.Columns.Add("ID_bm", GetType(Integer))
            dtLopTc.Columns.Add("Bo_mon", GetType(String))
            dtLopTc.Columns.Add("Ten_khoa", GetType(String))
            dtLopTc.Columns.Add("ID_cb", GetType(String))
            dtLopTc.Columns.Add("ID_mon_tc", GetType(Integer))
            dtLopTc.Columns.Add("ID_lop_tc", GetType(Integer))
            dtLopTc.Columns.Add("ID_lop_lt", GetType(Integer))
            dtLopTc.Columns.Add("So_tiet_tuan", GetType(Integer))
            dtLopTc.Columns.Add("So_buoi_tuan", GetType(Integer))
            dtLopTc.Columns.Add("Con_lai", GetType(Integer))
            dtLopTc.Columns.Add("ID_dts", GetType(String))
            dtLopTc.Columns.Add("Ho_ten", GetType(String))
            dtLopTc.Columns.Add("Ten_mon", GetType(String))
            dtLopTc.Columns.Add("Ten_lop_tc", GetType(String))
            dtLopTc.Columns.Add("Ky_hieu", GetType(String))
            dtLopTc.Columns.Add("isMonChung", GetType(Boolean))
            dtLopTc.Columns.Add("Ten_lop", GetType(String))
            dtLopTc.Columns.Add("Nhom_th", GetType(String))
            ' One text column is added per weekday from Thu_bat_dau to Thu_ket_thuc. These columns
            ' hold the placed schedule text.
            For i As Integer = Thu_bat_dau To Thu_ket_thuc
                dtLopTc.Columns.Add("Thu_" & i, GetType(String))
            Next


            For Each itm As LopTinChiModel In bllLopTinChi.GetListLopTinChi()
                'Select mon hoc
                Dim dr As DataRow = dtLopTc.NewRow
                Dim arrR() As DataRow = dtMonHoc.Select("ID_mon='" & itm.ID_mon & "'")
                dr("ID_mon") = itm.ID_mon
                dr("ID_bm") = 0
                If arrR.Length > 0 Then dr("ID_bm") = arrR(0)("ID_bm")

                dr("Bo_mon") = String.Empty
                dr("ID_khoa") = 0
                dr("Ten_khoa") = String.Empty
                If arrR.Length > 0 Then dr("Bo_mon") = arrR(0)("Bo_mon")
                If arrR.Length > 0 Then dr("ID_khoa") = arrR(0)("ID_khoa")
                If arrR.Length > 0 Then dr("Ten_khoa") = arrR(0)("Ten_khoa")
                dr("ID_cb") = itm.ID_cb

                dr("ID_mon_tc") = itm.ID_mon_tc
                dr("ID_lop_tc") = itm.ID_lop_tc
                dr("ID_lop_lt") = itm.ID_lop_lt
                dr("So_tiet_tuan") = itm.So_tiet_tuan
                dr("So_buoi_tuan") = itm.So_buoi_tuan
                dr("Ho_ten") = itm.Ho_ten
                dr("Ten_lop_tc") = itm.Ten_lop_tc
                dr("Ten_mon") = itm.Ten_mon
                If itm.isThuc_hanh Then
                    dr("Nhom_th") = "Thực hành"
                Else
                    dr("Nhom_th") = "Lý thuyết"
                End If
                dr("Ky_hieu") = itm.Ky_hieu
                ' The column was added as "isMonChung". DataRow lookup by name falls back to a
                ' case-insensitive match, so this resolves to it.
                dr("IsMonChung") = itm.IsMonChung
                'Lop sinh vien
                Dim sLopSV As String = String.Empty
                ' The "_" seed avoids a leading comma. ID_dts 5 and 7 give "_,5,7", which becomes
                ' "5,7". No ID_dts leaves "_", which becomes "".
                Dim sID_dt As String = "_"
                For Each ID_dt In itm.ID_dts
                    sID_dt = sID_dt & "," & ID_dt.ToString
                Next

                sID_dt = sID_dt.Replace("_,", "").Replace("_", "")
                dr("ID_dts") = sID_dt
                ' IN(-1) keeps the Select expression valid and matches no student class.
                If sID_dt = "" Then sID_dt = "-1"
                Dim arrLopSV() As DataRow = dtLopSV.Select("ID_dt IN(" & sID_dt & ")")
                For iLop_SV As Integer = 0 To arrLopSV.Length - 1
                    If sLopSV = String.Empty Then
                        sLopSV = arrLopSV(iLop_SV)("Ten_lop").ToString
                    Else
                        sLopSV = sLopSV & "," & arrLopSV(iLop_SV)("Ten_lop").ToString
                    End If
                Next
                dr("Ten_lop") = sLopSV

                ' Sessions are matched on both ID_lop_tc and ID_lop_lt, so the theory and practice
                ' parts of a credit class are counted in separate rows.
                Dim listSuKienCuaLopTc As List(Of Su_kienModel) = (From x As Su_kienModel In mlistSuKien Where x.ID_lop_tc = itm.ID_lop_tc _
                                            AndAlso x.ID_lop_lt = itm.ID_lop_lt).ToList()
                Dim iConLai As Integer = itm.So_buoi_tuan - listSuKienCuaLopTc.Where(Function(x) x.isXep).Count()
                ' Only placed sessions count: 3 sessions a week with 1 placed give 2. Zero or negative
                ' is stored as DBNull, so the cell shows blank.
                dr("Con_lai") = IIf(iConLai < 0, DBNull.Value, iConLai)
                If dr("Con_lai").ToString = "0" Then
                    dr("Con_lai") = DBNull.Value
                End If

                'add lich da xep
                For Each item As Su_kienModel In listSuKienCuaLopTc
                    ' Sessions on days outside the displayed range are skipped. A later session on
                    ' the same day overwrites the earlier text in that cell.
                    If item.Thu >= Thu_bat_dau And item.Thu <= Thu_ket_thuc Then
                        dr("Thu_" & item.Thu) = item.LichHoc
                    End If
                Next
                If dsID_lops <> "0" Then
                    Dim arrID_lops() As String = dsID_lops.Split(",")
                    For i2 As Integer = 0 To arrID_lops.Length - 1
                        ' Each listed ID is converted implicitly to Integer. Exit For adds the row
                        ' once, at the first student class it contains, even if several match.
                        Dim ID_lop As Integer = arrID_lops(i2)
                        If (itm.ID_lops.Contains(ID_lop)) Then
                            mListAddedLopTinChi.Add(itm)
                            dtLopTc.Rows.Add(dr)
                            Exit For
                        End If
                    Next
                Else
                    mListAddedLopTinChi.Add(itm)
                    dtLopTc.Rows.Add(dr)
                End If


            Next

            Dim dv As DataView = dtLopTc.DefaultView
            ' ToTable copies the rows in the view's sort order into a new table, so the caller
            ' gets them ordered by subject name and then by class keys.
            dv.Sort = "Ten_mon,ID_lop_tc,ID_lop_lt,Ten_lop_tc,Nhom_th"
            dtLopTc = dv.ToTable
            Return dtLopTc

        Catch ex As Exception
            Throw ex
        End Try
    End Function


End Class
End Namespace
