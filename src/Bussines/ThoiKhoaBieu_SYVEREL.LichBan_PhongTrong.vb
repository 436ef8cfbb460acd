' Builds grid-style DataTables of occupancy from the class's shared event list mlistSuKien,
' together with the teacher list bllGiaoVien and the room list bllPhongHoc, and picks a room for a
' requested slot. The day and period ranges Thu_bat_dau..Thu_ket_thuc and
' Tiet_bat_dau..Tiet_ket_thuc name the per-day or per-period columns of each grid. Periods are
' zero-based in the events and shown one-based, from Tiet+1 to Tiet+So_tiet. The weekly views keep
' only events active in the given week number, while the full-stage views mark week-plan columns
' by date overlap. TimPhongTrong ranks candidate rooms through GetCaHoc.
Imports TELVILIO.Objects
Imports TELVILIO.DBManager.TELVILIOData
Imports System.Data.SqlClient
Imports TELVILIO.Utils

Namespace Bussines
Partial Public Class ThoiKhoaBieu_SYVEREL

    ''' <summary>
    ''' Builds one row per room that has at least one placed event (Thu and Tiet not negative,
    ''' ID_phong positive), with one column per day and period named "T.thu.tiet". An event fills
    ''' each period it spans, from Tiet to Tiet+So_tiet-1, so Thu=1, Tiet=3, So_tiet=2 writes into
    ''' T.1.3 and T.1.4. Periods past Tiet_ket_thuc have no column and are dropped.
    ''' </summary>
    Function LoadLichMoPhong() As DataTable
        Try
            Dim dt As New DataTable
            dt.Columns.Add("ID_phong", GetType(Integer))
            dt.Columns.Add("So_phong", GetType(String))
            For thu = Thu_bat_dau To Thu_ket_thuc
                For tiet = Tiet_bat_dau To Tiet_ket_thuc
                    dt.Columns.Add("T." & thu & "." & tiet)
                Next
            Next
            dt.Columns.Add("So_phong_1", GetType(String))

            '==========Add Data
            For Each sk In mlistSuKien
                If sk.Thu >= 0 And sk.Tiet >= 0 And sk.ID_phong > 0 Then
                    For tiet = sk.Tiet To sk.Tiet + sk.So_tiet - 1
                        ' The row is only looked up or created once a matching column exists, so a
                        ' room whose events all fall outside the grid gets no row.
                        If dt.Columns.Contains("T." & sk.Thu & "." & tiet) Then
                            ' The row is found by ID_phong, so all events of one room share a
                            ' single row whatever their order in mlistSuKien.
                            Dim drs = dt.Select("ID_phong='" & sk.ID_phong & "'")
                            Dim drm As DataRow
                            If drs.Length = 0 Then
                                drm = dt.NewRow
                                drm("ID_phong") = sk.ID_phong
                                drm("So_phong") = sk.So_phong.Trim
                                drm("So_phong_1") = sk.So_phong.Trim
                                dt.Rows.Add(drm)
                            Else
                                drm = drs(0)
                            End If
                            ' An empty cell reads as an empty string, so every class name, the
                            ' first one included, is preceded by a line break, and classes sharing
                            ' a period stack up one per line.
                            drm("T." & sk.Thu & "." & tiet) = drm("T." & sk.Thu & "." & tiet).ToString & vbNewLine & sk.Ten_lop_tc
                        End If
                    Next
                End If
            Next
            Dim dv As DataView = dt.DefaultView
            dv.Sort = "So_phong"
            ' ToTable copies the view's rows, in So_phong order, into a new table.
            Return dv.ToTable
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds one row per teacher in bllGiaoVien, with a text column per day named "T_thu". All
    ''' teachers are included when ID_bm is -1, otherwise only those of that ID_bm. Day cells are
    ''' filled by GetListTiet from the teacher's events of that day across all weeks. When
    ''' ChoPhepNapLich is False the day cells stay empty.
    ''' </summary>
    Function LichBanGiaoVienFullGiaiDoan(ByVal Tu_ngay As Date, ByVal Den_ngay As Date, ByVal ID_cb As String, Optional ByVal ID_bm As Integer = -1, Optional dtTiets As DataTable = Nothing, Optional ByVal ChoPhepNapLich As Boolean = True) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("ID_cb", GetType(String))
        dt.Columns.Add("isID_cb_selected", GetType(Boolean))
        dt.Columns.Add("Ma_cb", GetType(String))
        dt.Columns.Add("Ho_ten", GetType(String))
        For thu = Thu_bat_dau To Thu_ket_thuc
            dt.Columns.Add("T_" & thu, GetType(String))
        Next
        For i = 0 To bllGiaoVien.Count - 1
            If ID_bm = -1 Or ID_bm = bllGiaoVien.Item(i).ID_bm Then
                Dim drt As DataRow = dt.NewRow
                drt("ID_cb") = bllGiaoVien.Item(i).ID_cb
                drt("Ma_cb") = bllGiaoVien.Item(i).Ma_cb
                drt("Ho_ten") = bllGiaoVien.Item(i).Ho_ten
                If bllGiaoVien.Item(i).ID_cb = ID_cb Then
                    drt("isID_cb_selected") = True
                Else
                    drt("isID_cb_selected") = False
                End If

                '=====Neu cho phep nap lich thi tiep tuc, khong thi break ve dong lap sau
                If ChoPhepNapLich Then
                    For thu = Thu_bat_dau To Thu_ket_thuc
                        ' Events are matched by day and teacher only, with no week filter.
                        Dim listSuKien As List(Of Su_kienModel) = (From k In mlistSuKien Where k.Thu = thu And (k.ID_cb_day = bllGiaoVien.Item(i).ID_cb) Order By k.Thu, k.Tiet).ToList
                        ' dtTiets is dereferenced here, so it must be passed whenever
                        ' ChoPhepNapLich is True. GetListTiet receives a copy made from its
                        ' default view, not the table itself.
                        drt("T_" & thu) = GetListTiet(listSuKien, dtTiets.DefaultView.ToTable)
                    Next
                End If
                dt.Rows.Add(drt)
            End If
        Next
        Dim dv As DataView = dt.DefaultView
        ' Puts the flagged teacher first, then orders the rest by Ho_ten.
        dv.Sort = "isID_cb_selected DESC,Ho_ten"
        Return dv.ToTable
    End Function

    ''' <summary>
    ''' Same teacher grid as LichBanGiaoVienFullGiaiDoan, but for one week and with columns named
    ''' "T.thu". Only events with Tu_tuan &lt;= Tuan_thu &lt;= Den_tuan are shown, and each cell
    ''' lists the class name and the one-based period range.
    ''' </summary>
    Function LichBanGiaoVien(ByVal Tuan_thu As Integer, ByVal ID_cb As String, Optional ByVal ID_bm As Integer = -1) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("ID_cb", GetType(String))
        dt.Columns.Add("isID_cb_selected", GetType(Boolean))
        dt.Columns.Add("Ma_cb", GetType(String))
        dt.Columns.Add("Ho_ten", GetType(String))
        For thu = Thu_bat_dau To Thu_ket_thuc
            dt.Columns.Add("T." & thu, GetType(String))
        Next
        For i = 0 To bllGiaoVien.Count - 1
            If ID_bm = -1 Or ID_bm = bllGiaoVien.Item(i).ID_bm Then
                Dim drt As DataRow = dt.NewRow
                drt("ID_cb") = bllGiaoVien.Item(i).ID_cb
                drt("Ma_cb") = bllGiaoVien.Item(i).Ma_cb
                drt("Ho_ten") = bllGiaoVien.Item(i).Ho_ten
                ' The list is not ordered, so entries within a cell follow the order of
                ' mlistSuKien.
                Dim listSuKien As List(Of Su_kienModel) = (From k In mlistSuKien Where k.Tu_tuan <= Tuan_thu And k.Den_tuan >= Tuan_thu And k.Thu >= Thu_bat_dau And k.Thu <= Thu_ket_thuc And k.ID_cb_day = bllGiaoVien.Item(i).ID_cb).ToList
                For Each r In listSuKien
                    ' Events outside Thu_bat_dau..Thu_ket_thuc, such as unplaced ones, have no
                    ' column and are left out. Several events on one day are separated by "---".
                    If drt("T." & r.Thu).ToString.Trim <> "" Then
                        drt("T." & r.Thu) = drt("T." & r.Thu) & vbNewLine & "---" & vbNewLine & r.Ten_lop_tc & vbNewLine & (r.Tiet + 1).ToString & "-" & (r.Tiet + r.So_tiet).ToString
                    Else
                        ' Periods are shown one-based, so Tiet=3 with So_tiet=2 gives "4-5".
                        drt("T." & r.Thu) = r.Ten_lop_tc & vbNewLine & (r.Tiet + 1).ToString & "-" & (r.Tiet + r.So_tiet).ToString
                    End If
                Next
                If bllGiaoVien.Item(i).ID_cb = ID_cb Then
                    drt("isID_cb_selected") = True
                Else
                    drt("isID_cb_selected") = False
                End If
                dt.Rows.Add(drt)
            End If
        Next
        Dim dv As DataView = dt.DefaultView
        dv.Sort = "isID_cb_selected DESC,Ho_ten"
        Return dv.ToTable
    End Function


    ''' <summary>
    ''' Builds one row per room in bllPhongHoc for week Tuan_thu, with no filtering of rooms.
    ''' isThucHanh is true when the room type equals LOAI_PHONG_THUC_HANH. Each day cell lists every
    ''' event of that room in the week: its week span within the stage
    ''' (Tu_tuan_trong_dot-Den_tuan_trong_dot), its class name and its one-based period range. The
    ''' selected ID_phong sorts first, then So_phong.
    ''' </summary>
    Function LichBanPhongHoc(ByVal Tuan_thu As Integer, ByVal ID_phong As Integer) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("ID_phong", GetType(Integer))
        dt.Columns.Add("isID_phong_selected", GetType(Boolean))
        dt.Columns.Add("So_phong", GetType(String))
        dt.Columns.Add("Suc_chua", GetType(Integer))
        dt.Columns.Add("isThucHanh", GetType(Boolean))
        For thu = Thu_bat_dau To Thu_ket_thuc
            dt.Columns.Add("T." & thu, GetType(String))
        Next
        For i = 0 To bllPhongHoc.Count - 1
            Dim drt As DataRow = dt.NewRow
            drt("ID_phong") = bllPhongHoc.Item(i).ID_phong
            drt("So_phong") = bllPhongHoc.Item(i).So_phong
            drt("Suc_chua") = bllPhongHoc.Item(i).Suc_chua
            drt("isThucHanh") = bllPhongHoc.Item(i).ID_loai_phong = PhongHoc_Const.LOAI_PHONG_THUC_HANH
            '=====Fill data into Datarow
            If bllPhongHoc.Item(i).ID_phong = 310 Or bllPhongHoc.Item(i).ID_phong = 322 Then
                bllPhongHoc.Item(i).ID_phong = bllPhongHoc.Item(i).ID_phong
            End If
            ' The second OrderBy replaces the first as the primary key, so events are ordered by
            ' Tiet. Because LINQ ordering is stable, Thu orders events that share the same Tiet.
            Dim listSuKien As List(Of Su_kienModel) = (From k In mlistSuKien Where k.Tu_tuan <= Tuan_thu And k.Den_tuan >= Tuan_thu And k.ID_phong = bllPhongHoc.Item(i).ID_phong).OrderBy(Function(x) x.Thu).OrderBy(Function(x As Su_kienModel) x.Tiet).ToList
            For Each r In listSuKien
                ' A later event on an already filled day is appended after a "---Tuần" separator
                ' line.
                If drt("T." & r.Thu).ToString.Trim <> "" Then
                    drt("T." & r.Thu) = drt("T." & r.Thu).ToString & vbNewLine & "---Tuần " & r.Tu_tuan_trong_dot & "-" & r.Den_tuan_trong_dot & vbNewLine & r.Ten_lop_tc & vbNewLine & (r.Tiet + 1).ToString & "-" & (r.Tiet + r.So_tiet).ToString
                Else
                    drt("T." & r.Thu) = "Tuần " & r.Tu_tuan_trong_dot & "-" & r.Den_tuan_trong_dot & vbNewLine & r.Ten_lop_tc & vbNewLine & (r.Tiet + 1).ToString & "-" & (r.Tiet + r.So_tiet).ToString
                End If
            Next
            If bllPhongHoc.Item(i).ID_phong = ID_phong Then
                drt("isID_phong_selected") = True
            Else
                drt("isID_phong_selected") = False
            End If
            dt.Rows.Add(drt)
        Next
        Dim dv As DataView = dt.DefaultView
        dv.Sort = "isID_phong_selected DESC,So_phong"
        Return dv.ToTable
    End Function

    ''' <summary>
    ''' Returns the ID_phong of a room for So_tiet periods starting at Tiet on day Thu, over weeks
    ''' Tu_tuan..Den_tuan. It returns 0 when Thu or Tiet is negative or when no room qualifies. A
    ''' candidate must pass isPhongHocOK_ByThuTiet, be absent from ListID_phong_history and match
    ''' the name pattern. Among candidates it prefers the room whose existing events in the same
    ''' session cover the fewest weeks.
    ''' </summary>
    Function TimPhongTrong(ByVal Thu As Integer, ByVal Tiet As Integer, ByVal So_tiet As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer, Optional ByVal Ten_phong As String = "", Optional ByVal ListID_phong_history As List(Of Integer) = Nothing) As Integer
        If Thu < 0 Or Tiet < 0 Then Return 0
        Dim iID_phong As Integer = 0  'ID phong tra ve
        Dim iID_phong_1 As Integer = 0   'ID phong tra ve
        Dim SoLanLapMin As Integer = Integer.MaxValue  'So bi trung Buoi
        Dim SoLanLapMin_1 As Integer = Integer.MaxValue  'So bi trung tuan
        Dim Cahoc As Integer = GetCaHoc(Thu, Tiet)
        If IsNothing(ListID_phong_history) Then ListID_phong_history = New List(Of Integer)

        For i = 0 To bllPhongHoc.Count - 1
            Dim ID_phong As Integer = bllPhongHoc.Item(i).ID_phong
            Dim So_phong As String = bllPhongHoc.Item(i).So_phong.ToUpper
            ' An empty or missing history list excludes nothing; otherwise, rooms already in the
            ' list are skipped.
            If isPhongHocOK_ByThuTiet(ID_phong, Thu, Tiet, So_tiet, Tu_tuan, Den_tuan) And (ListID_phong_history.Count = 0 Or Not ListID_phong_history.Contains(ID_phong)) Then
                ' Ten_phong holds '%'-separated fragments, and each must occur somewhere in the
                ' uppercased room number, so "A%1" accepts both "A101" and "1A". Fragments are
                ' compared as given and case-sensitively, so letters in a fragment must be
                ' uppercase to match.
                Dim da_split() As String = Ten_phong.Split("%"c)
                Dim isCheck As Boolean = True
                If Ten_phong = String.Empty Then isCheck = True
                For k = 0 To da_split.Length - 1
                    If Not So_phong.Contains(da_split(k)) Then
                        isCheck = False
                        Exit For
                    End If
                Next
                If Not isCheck Then Continue For
                '#2: Loop through list to find Min List Conflit:
                Dim listSuKienPhong As List(Of Su_kienModel) = (From k In mlistSuKien Where k.ID_phong = ID_phong).ToList
                Dim SoLanLap As Integer = 0
                Dim SoLanLap_1 As Integer = 0
                ' Each event of the room is weighted by its number of weeks. For example, a
                ' requested Tiet=4 falls in session 1. A room with one event at Tiet 3 over weeks
                ' 1-10 and another at Tiet 7 over weeks 1-5 gets SoLanLap=10 and SoLanLap_1=15.
                ' GetCaHoc ignores Thu, so same-session events on every day count.
                For j = 0 To listSuKienPhong.Count - 1
                    If GetCaHoc(listSuKienPhong.Item(j).Thu, listSuKienPhong.Item(j).Tiet) = Cahoc Then SoLanLap += listSuKienPhong.Item(j).Den_tuan - listSuKienPhong.Item(j).Tu_tuan + 1
                    SoLanLap_1 += listSuKienPhong.Item(j).Den_tuan - listSuKienPhong.Item(j).Tu_tuan + 1
                Next
                ' Both trackers start above any count and use <=, so the first qualifying room
                ' always sets them, and on a tie the later room in bllPhongHoc wins. The room kept
                ' is the one with the smallest count.
                If SoLanLap <= SoLanLapMin Then
                    SoLanLapMin = SoLanLap
                    iID_phong = ID_phong
                End If
                If SoLanLap_1 <= SoLanLapMin_1 Then
                    SoLanLapMin_1 = SoLanLap_1
                    iID_phong_1 = ID_phong
                End If
            End If
        Next
        ' When no room qualifies, both IDs stay 0, so 0 is returned.
        If iID_phong > 0 Then Return iID_phong
        Return iID_phong_1
    End Function

    ''' <summary>
    ''' Maps a zero-based period to a session of three periods: 0-2 gives 0, 3-5 gives 1, 6-8 gives
    ''' 2, 9-11 gives 3, and 12 or more gives 4. For example, Tiet=7 gives 2. Negative periods fall
    ''' to 0, and Thu has no effect on the result.
    ''' </summary>
    Private Function GetCaHoc(ByVal Thu As Integer, ByVal Tiet As Integer) As Integer
        Dim Cahoc = 0
        If 0 <= Tiet And Tiet <= 2 Then Cahoc = 0
        If 3 <= Tiet And Tiet <= 5 Then Cahoc = 1
        If 6 <= Tiet And Tiet <= 8 Then Cahoc = 2
        If 9 <= Tiet And Tiet <= 11 Then Cahoc = 3
        If 12 <= Tiet Then Cahoc = 4
        Return Cahoc
    End Function
    ''' <summary>
    ''' Builds a period-by-week matrix for one teacher: one row per day and period in range, and one
    ''' column per week plan in mkhTuan, named "." plus its ID_kh_tuan. A cell gets "x" when an
    ''' event of the teacher starts at that day and period and its Tu_ngay..Den_ngay overlaps that
    ''' week's dates. When ID_cb is not numeric, or TimGiaoVien finds no teacher, the columns are
    ''' returned with no rows.
    ''' </summary>
    Function LichBanTheoGiaoVienFullGiaiDoan(ByVal ID_cb As String, ByVal mkhTuan As KeHoachTuan_BLL) As DataTable
        Dim Tu_ngay As Date = mkhTuan.MinDate
        Dim Den_ngay As Date = mkhTuan.MaxDate
        Dim dt As New DataTable
        dt.Columns.Add("ID_cb", GetType(String))
        dt.Columns.Add("Ma_cb", GetType(String))
        dt.Columns.Add("Ho_ten", GetType(String))
        dt.Columns.Add("Thu", GetType(Integer))
        dt.Columns.Add("Tiet", GetType(String))
        dt.Columns.Add("Cap_tiet", GetType(String))
        For i = 0 To mkhTuan.Count - 1
            dt.Columns.Add("." & mkhTuan.KeHoachTuan(i).ID_kh_tuan)
        Next
        '=========Fill data
        If Not IsNumeric(ID_cb) Then Return dt
        Dim cb As TELVILIOGiaoVien = bllGiaoVien.TimGiaoVien(ID_cb)
        If IsNothing(cb) Then Return dt
        Dim listSuKien As List(Of Su_kienModel) = (From r In mlistSuKien Where r.ID_cb_day = ID_cb).OrderBy(Function(x) x.Thu).OrderBy(Function(y As Su_kienModel) y.Tiet).ToList
        For thu = Thu_bat_dau To Thu_ket_thuc
            For tiet = Tiet_bat_dau To Tiet_ket_thuc
                Dim drw As DataRow = dt.NewRow
                drw("ID_cb") = cb.ID_cb
                drw("Ma_cb") = cb.Ma_cb
                drw("Ho_ten") = cb.Ho_ten
                ' Days and periods are shown shifted, so thu 0 appears as 2 and period 0 appears
                ' as 1.
                drw("Thu") = thu + 2
                ' "cap_tiet" resolves to the Cap_tiet column because DataTable column lookup falls
                ' back to a case-insensitive match.
                drw("cap_tiet") = tiet + 1
                drw("Tiet") = tiet + 1
                '#####Tim cac su kien day trong thu, tiet nay:################
                Dim listThuTiet As List(Of Su_kienModel) = (From r In listSuKien Where r.Thu = thu And r.Tiet = tiet).ToList
                For Each r In listThuTiet
                    For iKh = 0 To mkhTuan.Count - 1
                        ' The overlap test is inclusive. An event covering days 5..20 marks a week
                        ' of days 14..20 and one of days 20..26, but not one of days 21..27.
                        If r.Tu_ngay <= mkhTuan.KeHoachTuan(iKh).Den_ngay And mkhTuan.KeHoachTuan(iKh).Tu_ngay <= r.Den_ngay Then
                            If dt.Columns.Contains("." & mkhTuan.KeHoachTuan(iKh).ID_kh_tuan) Then
                                drw("." & mkhTuan.KeHoachTuan(iKh).ID_kh_tuan) = "x"
                            End If
                        End If
                    Next
                Next
                dt.Rows.Add(drw)
            Next
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Builds the same matrix as LichBanTheoGiaoVienFullGiaiDoan, keyed by room instead of teacher.
    ''' A non-positive ID_phong returns the columns with no rows, and So_phong comes from
    ''' Tim_Ten_phong.
    ''' </summary>
    Function LichBanTheoPhongHocFullGiaiDoan(ByVal ID_phong As Integer, ByVal mkhTuan As KeHoachTuan_BLL) As DataTable
        Dim Tu_ngay As Date = mkhTuan.MinDate
        Dim Den_ngay As Date = mkhTuan.MaxDate
        Dim dt As New DataTable
        dt.Columns.Add("ID_phong", GetType(Integer))
        dt.Columns.Add("So_phong", GetType(String))
        dt.Columns.Add("Thu", GetType(Integer))
        dt.Columns.Add("Tiet", GetType(String))
        dt.Columns.Add("Cap_tiet", GetType(String))
        For i = 0 To mkhTuan.Count - 1
            dt.Columns.Add("." & mkhTuan.KeHoachTuan(i).ID_kh_tuan)
        Next
        '=========Fill data
        If ID_phong <= 0 Then Return dt
        Dim So_phong As String = bllPhongHoc.Tim_Ten_phong(ID_phong)
        Dim listSuKien As List(Of Su_kienModel) = (From r In mlistSuKien Where r.ID_phong = ID_phong).OrderBy(Function(x) x.Thu).OrderBy(Function(y As Su_kienModel) y.Tiet).ToList
        For thu = Thu_bat_dau To Thu_ket_thuc
            For tiet = Tiet_bat_dau To Tiet_ket_thuc
                Dim drw As DataRow = dt.NewRow
                drw("ID_phong") = ID_phong
                drw("So_phong") = So_phong
                drw("Thu") = thu + 2
                drw("cap_tiet") = tiet + 1
                drw("Tiet") = tiet + 1
                '#####Tim cac su kien day trong thu, tiet nay:################
                Dim listThuTiet As List(Of Su_kienModel) = (From r In listSuKien Where r.Thu = thu And r.Tiet = tiet).ToList
                For Each r In listThuTiet
                    For iKh = 0 To mkhTuan.Count - 1
                        ' The week column is marked when the event's dates and the week plan's
                        ' dates share at least one day, both ends included.
                        If r.Tu_ngay <= mkhTuan.KeHoachTuan(iKh).Den_ngay And mkhTuan.KeHoachTuan(iKh).Tu_ngay <= r.Den_ngay Then
                            If dt.Columns.Contains("." & mkhTuan.KeHoachTuan(iKh).ID_kh_tuan) Then
                                drw("." & mkhTuan.KeHoachTuan(iKh).ID_kh_tuan) = "x"
                            End If
                        End If
                    Next
                Next
                dt.Rows.Add(drw)
            Next
        Next
        Return dt
    End Function

End Class
End Namespace
