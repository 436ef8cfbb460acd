' Builds timetable grids for one or more classes, each row being one class in one PLAN_NhipHoc
' week range and, where groups exist, one Nhom_chuyen_nganh group. The constructor loads the
' year's week plan and its PLAN_SuKienKhac rows; GetTenNhip turns a week range into a label that
' lists those events. ThoiKhoaBieuLop and ThoiKhoaBieuLop_Print both read class events through
' SuKienLop, run CheckNhipHoc for each class, then fill one text column per weekday and slot. The
' screen version wraps each entry in color markup. The print version joins entries with tabs so
' that SplitRow can spread them over extra rows.
Imports TELVILIOConnect
Public Class PLAN_SukiensTinChi_TC_BLL

    ''' <summary>
    ''' Text colors read only by GetColorBySTT, indexed by STT Mod length, so any subject count
    ''' wraps back to the first color.
    ''' </summary>
    Private _ColorName() As String = {"#007bff", "#6610f2", "#e83e8c", "#fd7e14", "#6c757d", "#17a2b8", "#ffc107", "#343a40"}
    ''' <summary>
    ''' Background colors given to subjects by Ten_mon and GetColorNameBySTT, also indexed modulo
    ''' the array length.
    ''' </summary>
    Private _ColorName_BackGround() As String = {"#fbc2eb", "#ffecd2", "#a1c4fd", "#84fab0", "#a8edea", "#fddb92", "#c1dfc4", "#a18cd1"}
    Private _ColorName_BackGround2() As String = {"#fcb69f", "#a6c1ee", "#fbc2eb", "#c2e9fb", "#8ec5fc", "#fed6e3", "#d1fdff", "#deecdd"}
    ''' <summary>
    ''' Week rows of every PLAN_KeHoachNam in the constructor's year; GetTenNhip finds the start and
    ''' end dates of a week here by Tuan_thu.
    ''' </summary>
    Public _dtKeHoachTuan As DataTable = Nothing
    Dim _Nam_hoc As String
    Dim _Ky_dang_ky As Integer
    ''' <summary>
    ''' PLAN_SuKienKhac rows of the year, with yyyyMMdd text copies of both dates so GetTenNhip can
    ''' filter them by plain string comparison.
    ''' </summary>
    Dim _dtNgayNghiToanTruong As DataTable
    ''' <summary>
    ''' Replaced by the event table of the latest ThoiKhoaBieuLop or ThoiKhoaBieuLop_Print call, so
    ''' it holds only the classes of that call.
    ''' </summary>
    Public _dtSuKiens As DataTable
    ''' <summary>
    ''' Both lookup tables are loaded once here, so later calls see the week plan and
    ''' PLAN_SuKienKhac rows as they stood at construction time.
    ''' </summary>
    Public Sub New(Nam_hoc As String, Ky_dang_ky As Integer)
        _Nam_hoc = Nam_hoc
        _Ky_dang_ky = Ky_dang_ky
        _dtSuKiens = New DataTable
        ' Single quotes in the year are doubled so the value stays inside the SQL string literal.
        _dtKeHoachTuan = Connect.SelectTable("Select a.* FROM PLAN_KeHoachTuan a JOIN PLAN_KeHoachNam b ON a.ID_kh = b.ID_kh WHERE b.Nam_hoc='" & Replace(_Nam_hoc, "'", "''") & "'")
        ' Style 112 gives yyyyMMdd, a fixed-width form whose text order matches date order.
        _dtNgayNghiToanTruong = Connect.SelectTable("Select a.*,CONVERT(nvarchar(10),a.Tu_ngay,112) AS Tu_ngay_text,CONVERT(nvarchar(10),a.Den_ngay,112) AS Den_ngay_text FROM PLAN_SuKienKhac a WHERE a.Nam_hoc='" & Replace(_Nam_hoc, "'", "''") & "'")

    End Sub
    ''' <summary>
    ''' Builds the label of a week range from the start date of Tu_tuan and the end date of
    ''' Den_tuan, then appends every PLAN_SuKienKhac row whose dates overlap that span.
    ''' </summary>
    Public Function GetTenNhip(Tu_tuan As Integer, Den_tuan As Integer) As String
        ' Indexing (0) on an empty Select result throws, so both week numbers must exist in
        ' _dtKeHoachTuan.
        Dim Tu_ngay As DateTime = _dtKeHoachTuan.Select("Tuan_thu='" & Tu_tuan & "'")(0)("Tu_ngay")
        Dim Den_ngay As DateTime = _dtKeHoachTuan.Select("Tuan_thu='" & Den_tuan & "'")(0)("Den_ngay")
        Dim dv As DataView = _dtNgayNghiToanTruong.DefaultView
        ' Overlap test: an event is kept when it starts on or before the range end and ends on or
        ' after the range start. For a range of 20240902 to 20240915, an event from 20240830 to
        ' 20240903 is kept. Setting RowFilter on DefaultView replaces the filter left by the
        ' previous call.
        dv.RowFilter = "Tu_ngay_text <= '" & Den_ngay.ToString("yyyyMMdd") & "' AND Den_ngay_text >= '" & Tu_ngay.ToString("yyyyMMdd") & "'"

        ' Week numbers under 10 get a leading zero, so weeks 3 to 12 give "Tuần 03-12".
        Dim text As String = "Tuần " & IIf(Tu_tuan < 10, "0" & Tu_tuan, Tu_tuan) & "-" & IIf(Den_tuan < 10, "0" & Den_tuan, Den_tuan)
        text &= ", Ngày " & Tu_ngay.ToString("dd/MM/yyyy") & "-" & Den_ngay.ToString("dd/MM/yyyy")
        ' Each matching event is added after a "----" separator, in the DefaultView's current
        ' order.
        For i As Integer = 0 To dv.Count - 1
            Dim noidung As String = dv(i)("Noi_dung").ToString
            Dim Tu_ngay_s As DateTime = dv(i)("Tu_ngay")
            Dim Den_ngay_s As DateTime = dv(i)("Den_ngay")
            Dim tu_tiet As Integer = dv(i)("Tu_tiet")
            Dim den_tiet As Integer = dv(i)("Den_tiet")
            ' A one-day event shows a single date; a longer one shows its first and last dates.
            If Tu_ngay_s = Den_ngay_s Then
                noidung &= "( Ngày " & Tu_ngay_s.ToString("dd/MM/yyyy")
            Else
                noidung &= "( Từ " & Tu_ngay_s.ToString("dd/MM/yyyy") & " - " & Den_ngay_s.ToString("dd/MM/yyyy")
            End If
            ' The Tiet range is shown only when it differs from 1 to 8, so an event from period 2
            ' to 8 adds ", Tiết 2 - 8".
            If tu_tiet <> 1 Or den_tiet <> 8 Then
                noidung &= ", Tiết " & tu_tiet & " - " & den_tiet
            End If
            noidung &= " )"
            text &= "----" & noidung
        Next
        Return text
    End Function
    ''' <summary>
    ''' Returns one row per class, PLAN_NhipHoc range and group, with each weekday and slot column
    ''' holding the color-marked text of every event placed in it; several events in one cell are
    ''' joined by a "-----" line.
    ''' </summary>
    Public Function ThoiKhoaBieuLop(ID_lops As String, Ky_dang_ky As Integer) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Ten_lop", GetType(String))
        dt.Columns.Add("ID_lop", GetType(Integer))
        dt.Columns.Add("PLAN_NhipHoc_ID", GetType(Integer))
        dt.Columns.Add("PLAN_NhipHoc_Tu_tuan", GetType(Integer))
        dt.Columns.Add("PLAN_NhipHoc_Den_tuan", GetType(Integer))
        dt.Columns.Add("PLAN_NhipHoc_Ten_nhip", GetType(String))
        dt.Columns.Add("Nhom_chuyen_nganh", GetType(String))
        ' Each weekday from eTHU.THU_HAI to eTHU.THU_SAU gets two slot columns named "T<day>_1"
        ' and "T<day>_2"; events are placed into them by name.
        For i As Integer = eTHU.THU_HAI To eTHU.THU_SAU
            For j As Integer = 1 To 2
                dt.Columns.Add("T" & i & "_" & j, GetType(String))
            Next
        Next
        Dim dtsk As DataTable = SuKienLop(ID_lops, Ky_dang_ky) 'Lây chủ đề sự kiện của các lớp
        ' The public field is updated so callers can read the events behind the grid just built.
        _dtSuKiens = dtsk
        ' This one view is refiltered for each class and range below; ToTable copies are taken so
        ' later filters do not change rows already read.
        Dim dv As DataView = dtsk.DefaultView

        Dim arr() As String = ID_lops.Split(",")
        For i As Integer = 0 To arr.Length - 1
            Dim lop As String = arr(i)
            ' CheckNhipHoc runs for every numeric ID before PLAN_NhipHoc is queried, so the query
            ' below sees the table only after those calls.
            If IsNumeric(lop) Then
                Dim bll As New PLAN_NhipHoc_BLL
                bll.CheckNhipHoc(lop, Ky_dang_ky)
            End If
        Next
        ' All ranges of the term are read once and then filtered per class through dv_nhip_hoc.
        Dim dt_nhiphoc As DataTable = Connect.SelectTable("Select * FROM PLAN_NhipHoc WHERE KY_dang_ky=" & Ky_dang_ky)
        Dim dv_nhip_hoc As DataView = dt_nhiphoc.DefaultView
        For i As Integer = 0 To arr.Length - 1
            Dim lop As String = arr(i)
            ' IDs that are zero or negative are skipped here, though the loop above also passed
            ' them to CheckNhipHoc.
            If IsNumeric(lop) AndAlso Convert.ToInt64(lop) > 0 Then
                dv_nhip_hoc.RowFilter = "ID_lop=" & lop.ToString
                dv_nhip_hoc.Sort = "Tu_tuan"
                ' Distinct ID_mon values whose positions pick each subject's text color through
                ' GetColorBySTT.
                Dim dt_mon_hoc As DataTable = dv.ToTable(True, "ID_mon")
                Dim dt_nhip_hoc_lop As DataTable = dv_nhip_hoc.ToTable
                ' Ranges are handled in Tu_tuan order, so a class's rows appear in week order.
                For k As Integer = 0 To dt_nhip_hoc_lop.Rows.Count - 1
                    Dim Tu_tuan As Integer = dt_nhip_hoc_lop.Rows(k)("Tu_tuan")
                    Dim Den_tuan As Integer = dt_nhip_hoc_lop.Rows(k)("Den_tuan")
                    Dim PLAN_NhipHoc_ID As Integer = dt_nhip_hoc_lop.Rows(k)("ID")
                    ' Events of this class whose week span overlaps the range; an event from week
                    ' 5 to 10 is taken for a range of weeks 8 to 15.
                    dv.RowFilter = "ID_lop =" & lop & " AND Tu_tuan <= " & Den_tuan & " AND Den_tuan >=" & Tu_tuan
                    ' Sorting by Ten_lop_hp sets the order in which several events are joined
                    ' inside one cell.
                    dv.Sort = "Ten_lop_hp"
                    Dim dt_sukien_lop As DataTable = dv.ToTable
                    Dim dt_nhom As DataTable = dv.ToTable(True, "Nhom_chuyen_nganh")
                    ' XuLyNhom drops any group list made up entirely of other group lists, so only
                    ' the finest groups get their own row.
                    dt_nhom = XuLyNhom(dt_nhom)
                    ' Rows(0) throws when the class ID is not in STU_Lop.
                    Dim dt_lop As DataTable = Connect.SelectTable("Select ID_lop,Ten_lop FROM STU_Lop WHERE ID_lop=" & lop)
                    ' One row per specialisation group is made only when more than one group is
                    ' left after XuLyNhom. Otherwise the class gets a single row, of the one group
                    ' left or of none.
                    If dt_nhom.Rows.Count > 1 Then
                        For nhom_idx As Integer = 0 To dt_nhom.Rows.Count - 1
                            If dt_nhom.Rows(nhom_idx)("Nhom_chuyen_nganh").ToString <> "" Then
                                Dim r As DataRow = dt.NewRow
                                r("Ten_lop") = dt_lop.Rows(0)("Ten_lop")
                                r("ID_lop") = dt_lop.Rows(0)("ID_lop")
                                r("PLAN_NhipHoc_ID") = dt_nhip_hoc_lop.Rows(k)("ID")
                                r("PLAN_NhipHoc_Tu_tuan") = dt_nhip_hoc_lop.Rows(k)("Tu_tuan")
                                r("PLAN_NhipHoc_Den_tuan") = dt_nhip_hoc_lop.Rows(k)("Den_tuan")
                                r("PLAN_NhipHoc_Ten_nhip") = GetTenNhip(dt_nhip_hoc_lop.Rows(k)("Tu_tuan"), dt_nhip_hoc_lop.Rows(k)("Den_tuan"))
                                r("Nhom_chuyen_nganh") = dt_nhom.Rows(nhom_idx)("Nhom_chuyen_nganh").ToString
                                dt.Rows.Add(r)
                            End If
                        Next
                    Else
                        Dim r As DataRow = dt.NewRow
                        r("Ten_lop") = dt_lop.Rows(0)("Ten_lop")
                        r("ID_lop") = dt_lop.Rows(0)("ID_lop")
                        r("PLAN_NhipHoc_ID") = dt_nhip_hoc_lop.Rows(k)("ID")
                        r("PLAN_NhipHoc_Tu_tuan") = dt_nhip_hoc_lop.Rows(k)("Tu_tuan")
                        r("PLAN_NhipHoc_Den_tuan") = dt_nhip_hoc_lop.Rows(k)("Den_tuan")
                        r("PLAN_NhipHoc_Ten_nhip") = GetTenNhip(dt_nhip_hoc_lop.Rows(k)("Tu_tuan"), dt_nhip_hoc_lop.Rows(k)("Den_tuan"))
                        ' With exactly one group left the row carries it; with none it carries an
                        ' empty string, and then only events without a group can match it.
                        r("Nhom_chuyen_nganh") = If(dt_nhom.Rows.Count = 1, dt_nhom.Rows(0)("Nhom_chuyen_nganh").ToString, String.Empty)
                        dt.Rows.Add(r)
                    End If
                    ' Each event goes into the rows of this class and range whose group matches
                    ' it, in the column named by its Thu and slot.
                    For j As Integer = 0 To dt_sukien_lop.Rows.Count - 1
                        Dim Ten_mon As String = dt_sukien_lop.Rows(j)("Ten_mon")
                        Dim Thu As String = dt_sukien_lop.Rows(j)("Thu")
                        Dim Tiet As String = dt_sukien_lop.Rows(j)("Tiet")
                        Dim So_tiet As String = dt_sukien_lop.Rows(j)("So_tiet")
                        Dim Tu_tuan_sk As String = dt_sukien_lop.Rows(j)("Tu_tuan")
                        Dim Den_tuan_sk As String = dt_sukien_lop.Rows(j)("Den_tuan")
                        Dim Ten_loai_tiet As String = dt_sukien_lop.Rows(j)("Ten_loai_tiet")
                        Dim Ten_nhom As String = dt_sukien_lop.Rows(j)("Ten_lop_hp").ToString
                        Dim ID_lop_lt As Integer = dt_sukien_lop.Rows(j)("ID_lop_lt")
                        Dim ID_mon As Integer = dt_sukien_lop.Rows(j)("ID_mon")
                        Dim Nhom_chuyen_nganh As String = dt_sukien_lop.Rows(j)("Nhom_chuyen_nganh")
                        Dim So_phong As String = dt_sukien_lop.Rows(j)("So_phong").ToString
                        Dim Ho_ten As String = dt_sukien_lop.Rows(j)("Ho_ten").ToString
                        Dim Ngay_thi_text As String = ""
                        Dim Ngay_thi_date As Date
                        If IsDate(dt_sukien_lop.Rows(j)("Ngay_thi")) Then
                            Ngay_thi_date = Convert.ToDateTime(dt_sukien_lop.Rows(j)("Ngay_thi"))
                            Ngay_thi_text = Ngay_thi_date.ToString("dd/MM/yyyy")
                        End If
                        ' Ten_nhom is rebuilt from Nhom_chuyen_nganh, so the Ten_lop_hp value read
                        ' above is not shown.
                        Ten_nhom = String.Empty
                        If Nhom_chuyen_nganh <> "" Then
                            Ten_nhom = "Tổ " & Nhom_chuyen_nganh
                        End If
                        ' A subject not found in dt_mon_hoc keeps index 0 and so the first color.
                        Dim index_mon As Integer = 0
                        For li As Integer = 0 To dt_mon_hoc.Rows.Count - 1
                            If dt_mon_hoc.Rows(li)("ID_mon") = ID_mon Then
                                index_mon = li
                                Exit For
                            End If
                        Next
                        ' Tiet values above 3 go to slot 2 and all others to slot 1; Tiet 4 fills
                        ' "T<Thu>_2".
                        Dim Tiet_sang_chieu As Integer = IIf(Tiet > 3, 2, 1)
                        ' An event whose Thu has no column in the grid is left out.
                        If dt.Columns.Contains("T" & Thu & "_" & Tiet_sang_chieu) Then
                            ' The exam date is shown only when its weekday (Monday 0) equals Thu.
                            If Ngay_thi_text <> "" And DateAndTime.Weekday(Ngay_thi_date, FirstDayOfWeek.Monday) - 1 = Thu Then
                                Ngay_thi_text = Ngay_thi_text
                            Else
                                Ngay_thi_text = String.Empty
                            End If
                            ' The color tag opened by GetColorBySTT is closed after the last line,
                            ' so all lines of one entry share the subject's color.
                            Dim text As String = GetColorBySTT(index_mon) & Ten_mon & vbCrLf
                            text &= IIf(ID_lop_lt > 0, "<b>" & Ten_nhom & "</b>" & vbCrLf, "")
                            text &= "<b>" & "(Tuần " & Tu_tuan_sk & "-" & Den_tuan_sk & ")</b>"
                            text &= vbCrLf & Ten_loai_tiet
                            text &= IIf(So_phong <> "", vbCrLf & "<b>P" & So_phong & "</b>", "")
                            text &= IIf(Ho_ten <> "", vbCrLf & "<b>GV: " & Ho_ten & "</b>", "")
                            text &= "<i><b>" & IIf(Ngay_thi_text <> "", vbCrLf & "Thi " & Ngay_thi_text, "") & "</b></i>"
                            text &= "</color>"
                            ' An event without a group is copied into every group row of this
                            ' class and range.
                            If Nhom_chuyen_nganh = "" Then
                                Dim rowsp() As DataRow = dt.Select("ID_lop='" & lop & "' AND PLAN_NhipHoc_ID='" & PLAN_NhipHoc_ID & "'")
                                For Each rp As DataRow In rowsp
                                    If rp("T" & Thu & "_" & Tiet_sang_chieu).ToString = "" Then
                                        rp("T" & Thu & "_" & Tiet_sang_chieu) = text
                                    Else
                                        ' A filled cell keeps its text, and the new entry follows
                                        ' a "-----" line.
                                        rp("T" & Thu & "_" & Tiet_sang_chieu) += vbCrLf & "-----" & vbCrLf & text
                                    End If
                                Next
                            Else
                                ' The event's group list is wrapped in commas and each row's own
                                ' group is tested as a comma-bounded part of it: an event for
                                ' "1,2" gives ",1,2," LIKE "%,2,%", so it reaches the rows of
                                ' groups 1 and 2 but not 12.
                                Dim rowsp() As DataRow = dt.Select("ID_lop='" & lop & "' AND PLAN_NhipHoc_ID='" & PLAN_NhipHoc_ID & "' AND ('," & Nhom_chuyen_nganh & ",') LIKE '%,' + Nhom_chuyen_nganh + ',%'")
                                For Each rp As DataRow In rowsp
                                    If rp("T" & Thu & "_" & Tiet_sang_chieu).ToString = "" Then
                                        rp("T" & Thu & "_" & Tiet_sang_chieu) = text
                                    Else
                                        rp("T" & Thu & "_" & Tiet_sang_chieu) += vbCrLf & "-----" & vbCrLf & text
                                    End If
                                Next
                            End If
                        End If
                    Next
                Next
            End If
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Drops, in place, each row whose comma-separated groups are all covered by other rows' lists.
    ''' With rows "1", "2", "1,2": for "1,2", row "2" removes "2" and row "1" removes "1", so the
    ''' list empties and the row is removed; "1" and "2" stay. Rows are visited from last to first
    ''' so a removal never shifts a row yet to be visited.
    ''' </summary>
    Function XuLyNhom(dt As DataTable) As DataTable
        For i As Integer = dt.Rows.Count - 1 To 0 Step -1
            Dim list_nhom As List(Of String) = dt.Rows(i)("Nhom_chuyen_nganh").ToString.Split(",").ToList
            For j As Integer = dt.Rows.Count - 1 To 0 Step -1
                If j <> i Then
                    Dim arr() As String = dt.Rows(j)("Nhom_chuyen_nganh").ToString.Split(",")
                    Dim count As Integer = 0
                    For Each x As String In arr
                        If list_nhom.Contains(x) Then
                            count += 1
                        End If
                    Next
                    ' Another list is subtracted only when every one of its groups is in this
                    ' row's list.
                    If count = arr.Length Then
                        For Each v As String In arr
                            list_nhom.Remove(v)
                        Next
                    End If
                    ' A partial overlap with another list stops the check for this row, and groups
                    ' not yet removed keep it in the table.
                    If count > 0 And count < arr.Length Then
                        Exit For
                    End If
                End If
            Next
            ' An empty list means the row's groups are all covered by others, so the row goes.
            If list_nhom.Count = 0 Then
                dt.Rows.RemoveAt(i)
            End If
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Distinct subject names of the classes, each given a pair of background colors by position;
    ''' with eight colors per list, the ninth name reuses the first pair.
    ''' </summary>
    Public Function Ten_mon(ID_lops As String, Ky_dang_ky As Integer) As DataTable
        Dim dt As DataTable = SuKienLop(ID_lops, Ky_dang_ky)
        Dim dt_mon As DataTable = dt.DefaultView.ToTable(True, "Ten_mon")
        dt_mon.Columns.Add("Color")
        dt_mon.Columns.Add("Color2")
        For i As Integer = 0 To dt_mon.Rows.Count - 1
            dt_mon.Rows(i)("Color") = _ColorName_BackGround(i Mod _ColorName_BackGround.Length)
            dt_mon.Rows(i)("Color2") = _ColorName_BackGround2(i Mod _ColorName_BackGround2.Length)
        Next
        Return dt_mon
    End Function
    ''' <summary>
    ''' Same grid as ThoiKhoaBieuLop but with plain text and tab-joined entries, which SplitRow then
    ''' spreads over extra rows.
    ''' </summary>
    Public Function ThoiKhoaBieuLop_Print(ID_lops As String, Ky_dang_ky As Integer) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Ten_lop", GetType(String))
        dt.Columns.Add("ID_lop", GetType(Integer))
        dt.Columns.Add("PLAN_NhipHoc_ID", GetType(Integer))
        dt.Columns.Add("PLAN_NhipHoc_Tu_tuan", GetType(Integer))
        dt.Columns.Add("PLAN_NhipHoc_Den_tuan", GetType(Integer))
        dt.Columns.Add("PLAN_NhipHoc_Ten_nhip", GetType(String))
        dt.Columns.Add("Nhom_chuyen_nganh", GetType(String))
        For i As Integer = eTHU.THU_HAI To eTHU.THU_SAU
            For j As Integer = 1 To 2
                dt.Columns.Add("T" & i & "_" & j, GetType(String))
            Next
        Next
        Dim dtsk As DataTable = SuKienLop(ID_lops, Ky_dang_ky) 'Lây chủ đề sự kiện của các lớp
        _dtSuKiens = dtsk
        Dim dv As DataView = dtsk.DefaultView

        Dim arr() As String = ID_lops.Split(",")
        For i As Integer = 0 To arr.Length - 1
            Dim lop As String = arr(i)
            If IsNumeric(lop) Then
                Dim bll As New PLAN_NhipHoc_BLL
                bll.CheckNhipHoc(lop, Ky_dang_ky)
            End If
        Next
        Dim dt_nhiphoc As DataTable = Connect.SelectTable("Select * FROM PLAN_NhipHoc WHERE KY_dang_ky=" & Ky_dang_ky)
        Dim dv_nhip_hoc As DataView = dt_nhiphoc.DefaultView
        For i As Integer = 0 To arr.Length - 1
            Dim lop As String = arr(i)
            If IsNumeric(lop) AndAlso Convert.ToInt64(lop) > 0 Then
                dv_nhip_hoc.RowFilter = "ID_lop=" & lop.ToString
                dv_nhip_hoc.Sort = "Tu_tuan"
                Dim dt_mon_hoc As DataTable = dv.ToTable(True, "ID_mon")
                Dim dt_nhip_hoc_lop As DataTable = dv_nhip_hoc.ToTable
                For k As Integer = 0 To dt_nhip_hoc_lop.Rows.Count - 1
                    Dim Tu_tuan As Integer = dt_nhip_hoc_lop.Rows(k)("Tu_tuan")
                    Dim Den_tuan As Integer = dt_nhip_hoc_lop.Rows(k)("Den_tuan")
                    Dim PLAN_NhipHoc_ID As Integer = dt_nhip_hoc_lop.Rows(k)("ID")
                    dv.RowFilter = "ID_lop =" & lop & " AND Tu_tuan <= " & Den_tuan & " AND Den_tuan >=" & Tu_tuan
                    dv.Sort = "Ten_lop_hp"
                    Dim dt_sukien_lop As DataTable = dv.ToTable
                    Dim dt_nhom As DataTable = dv.ToTable(True, "Nhom_chuyen_nganh")
                    dt_nhom = XuLyNhom(dt_nhom)
                    Dim dt_lop As DataTable = Connect.SelectTable("Select ID_lop,Ten_lop FROM STU_Lop WHERE ID_lop=" & lop)
                    If dt_nhom.Rows.Count > 1 Then
                        For nhom_idx As Integer = 0 To dt_nhom.Rows.Count - 1
                            If dt_nhom.Rows(nhom_idx)("Nhom_chuyen_nganh").ToString <> "" Then
                                Dim r As DataRow = dt.NewRow
                                r("Ten_lop") = dt_lop.Rows(0)("Ten_lop")
                                r("ID_lop") = dt_lop.Rows(0)("ID_lop")
                                r("PLAN_NhipHoc_ID") = dt_nhip_hoc_lop.Rows(k)("ID")
                                r("PLAN_NhipHoc_Tu_tuan") = dt_nhip_hoc_lop.Rows(k)("Tu_tuan")
                                r("PLAN_NhipHoc_Den_tuan") = dt_nhip_hoc_lop.Rows(k)("Den_tuan")
                                r("PLAN_NhipHoc_Ten_nhip") = GetTenNhip(dt_nhip_hoc_lop.Rows(k)("Tu_tuan"), dt_nhip_hoc_lop.Rows(k)("Den_tuan"))
                                r("Nhom_chuyen_nganh") = dt_nhom.Rows(nhom_idx)("Nhom_chuyen_nganh").ToString
                                dt.Rows.Add(r)
                            End If
                        Next
                    Else
                        Dim r As DataRow = dt.NewRow
                        r("Ten_lop") = dt_lop.Rows(0)("Ten_lop")
                        r("ID_lop") = dt_lop.Rows(0)("ID_lop")
                        r("PLAN_NhipHoc_ID") = dt_nhip_hoc_lop.Rows(k)("ID")
                        r("PLAN_NhipHoc_Tu_tuan") = dt_nhip_hoc_lop.Rows(k)("Tu_tuan")
                        r("PLAN_NhipHoc_Den_tuan") = dt_nhip_hoc_lop.Rows(k)("Den_tuan")
                        r("PLAN_NhipHoc_Ten_nhip") = GetTenNhip(dt_nhip_hoc_lop.Rows(k)("Tu_tuan"), dt_nhip_hoc_lop.Rows(k)("Den_tuan"))
                        r("Nhom_chuyen_nganh") = If(dt_nhom.Rows.Count = 1, dt_nhom.Rows(0)("Nhom_chuyen_nganh").ToString, String.Empty)
                        dt.Rows.Add(r)
                    End If
                    For j As Integer = 0 To dt_sukien_lop.Rows.Count - 1
                        Dim Ten_mon As String = dt_sukien_lop.Rows(j)("Ten_mon")
                        Dim Thu As String = dt_sukien_lop.Rows(j)("Thu")
                        Dim Tiet As String = dt_sukien_lop.Rows(j)("Tiet")
                        Dim So_tiet As String = dt_sukien_lop.Rows(j)("So_tiet")
                        Dim Tu_tuan_sk As String = dt_sukien_lop.Rows(j)("Tu_tuan")
                        Dim Den_tuan_sk As String = dt_sukien_lop.Rows(j)("Den_tuan")
                        Dim Ten_loai_tiet As String = dt_sukien_lop.Rows(j)("Ten_loai_tiet")
                        Dim Ten_nhom As String = dt_sukien_lop.Rows(j)("Ten_lop_hp").ToString
                        Dim ID_lop_lt As Integer = dt_sukien_lop.Rows(j)("ID_lop_lt")
                        Dim ID_mon As Integer = dt_sukien_lop.Rows(j)("ID_mon")
                        Dim Nhom_chuyen_nganh As String = dt_sukien_lop.Rows(j)("Nhom_chuyen_nganh")
                        Dim So_phong As String = dt_sukien_lop.Rows(j)("So_phong").ToString
                        Dim Ngay_thi_text As String = ""
                        Dim Ngay_thi_date As Date
                        If IsDate(dt_sukien_lop.Rows(j)("Ngay_thi")) Then
                            Ngay_thi_date = Convert.ToDateTime(dt_sukien_lop.Rows(j)("Ngay_thi"))
                            Ngay_thi_text = Ngay_thi_date.ToString("dd/MM/yyyy")
                        End If
                        Ten_nhom = String.Empty
                        If Nhom_chuyen_nganh <> "" Then
                            Ten_nhom = "Tổ " & Nhom_chuyen_nganh
                        End If
                        Dim index_mon As Integer = 0
                        For li As Integer = 0 To dt_mon_hoc.Rows.Count - 1
                            If dt_mon_hoc.Rows(li)("ID_mon") = ID_mon Then
                                index_mon = li
                                Exit For
                            End If
                        Next
                        Dim Tiet_sang_chieu As Integer = IIf(Tiet > 3, 2, 1)
                        If dt.Columns.Contains("T" & Thu & "_" & Tiet_sang_chieu) Then
                            If Ngay_thi_text <> "" And DateAndTime.Weekday(Ngay_thi_date, FirstDayOfWeek.Monday) - 1 = Thu Then
                                Ngay_thi_text = Ngay_thi_text
                            Else
                                Ngay_thi_text = String.Empty
                            End If
                            ' Plain text without color or bold markup, and without the teacher
                            ' name the screen version adds.
                            Dim text As String = Ten_mon & vbCrLf
                            text &= IIf(ID_lop_lt > 0, Ten_nhom & vbCrLf, "")
                            text &= "(Tuần " & Tu_tuan_sk & "-" & Den_tuan_sk & ")"
                            text &= vbCrLf & Ten_loai_tiet
                            text &= IIf(So_phong <> "", vbCrLf & "P" & So_phong, "")
                            text &= IIf(Ngay_thi_text <> "", vbCrLf & "Thi " & Ngay_thi_text, "")
                            If Nhom_chuyen_nganh = "" Then
                                Dim rowsp() As DataRow = dt.Select("ID_lop='" & lop & "' AND PLAN_NhipHoc_ID='" & PLAN_NhipHoc_ID & "'")
                                For Each rp As DataRow In rowsp
                                    If rp("T" & Thu & "_" & Tiet_sang_chieu).ToString = "" Then
                                        rp("T" & Thu & "_" & Tiet_sang_chieu) = text
                                    Else
                                        ' The tab is the separator SplitRow splits on, so entry
                                        ' text must not itself contain tabs.
                                        rp("T" & Thu & "_" & Tiet_sang_chieu) += vbTab & text
                                    End If
                                Next
                            Else
                                Dim rowsp() As DataRow = dt.Select("ID_lop='" & lop & "' AND PLAN_NhipHoc_ID='" & PLAN_NhipHoc_ID & "' AND ('," & Nhom_chuyen_nganh & ",') LIKE '%,' + Nhom_chuyen_nganh + ',%'")
                                For Each rp As DataRow In rowsp
                                    If rp("T" & Thu & "_" & Tiet_sang_chieu).ToString = "" Then
                                        rp("T" & Thu & "_" & Tiet_sang_chieu) = text
                                    Else
                                        rp("T" & Thu & "_" & Tiet_sang_chieu) += vbTab & text
                                    End If
                                Next
                            End If
                        End If
                    Next
                Next
            End If
        Next
        ' Each row whose cells hold several tab-joined entries is expanded into that many rows.
        Return SplitRow(dt)
    End Function
    ''' <summary>
    ''' Adds So_dong (lines needed) and Idx (0 for the original row, 1 and up for copies), splits
    ''' every slot cell on tabs across the original and its copies, then fills empty copy cells from
    ''' the line above and sorts so each copy follows its original.
    ''' </summary>
    Private Function SplitRow(dt As DataTable) As DataTable
        If Not dt.Columns.Contains("So_dong") Then dt.Columns.Add("So_dong")
        If Not dt.Columns.Contains("Idx") Then dt.Columns.Add("Idx")
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim max_row As Integer = 0
            For j As Integer = 0 To dt.Columns.Count - 1
                Dim col As String = dt.Columns(j).ColumnName
                ' Slot columns are told apart by a four-character name starting with "T", such as
                ' "T2_1"; no other column of this table matches.
                If col.Length = 4 And col.Substring(0, 1) = "T" Then
                    Dim val As String = dt.Rows(i)(j).ToString
                    Dim arr() As String = val.Split(vbTab)
                    ' So_dong is the highest part count among the row's slots: cells with 1, 3 and
                    ' 2 entries give 3.
                    max_row = IIf(max_row < arr.Count, arr.Count, max_row)
                End If
            Next
            dt.Rows(i)("Idx") = 0
            dt.Rows(i)("So_dong") = max_row
        Next
        ' The loop bound is taken once, so copies added inside the loop are not split again.
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim sum_idx As Integer = dt.Rows(i)("So_dong")
            Dim list_row As New List(Of DataRow)
            ' So_dong minus one copies are added, carrying the row's key columns so the final sort
            ' keeps them together.
            For idx As Integer = 1 To sum_idx - 1
                Dim R As DataRow = dt.NewRow
                R("Idx") = idx
                R("Ten_lop") = dt.Rows(i)("Ten_lop")
                R("ID_lop") = dt.Rows(i)("ID_lop")
                R("PLAN_NhipHoc_ID") = dt.Rows(i)("PLAN_NhipHoc_ID")
                R("PLAN_NhipHoc_Tu_tuan") = dt.Rows(i)("PLAN_NhipHoc_Tu_tuan")
                R("PLAN_NhipHoc_Den_tuan") = dt.Rows(i)("PLAN_NhipHoc_Den_tuan")
                R("PLAN_NhipHoc_Ten_nhip") = dt.Rows(i)("PLAN_NhipHoc_Ten_nhip")
                R("Nhom_chuyen_nganh") = dt.Rows(i)("Nhom_chuyen_nganh")
                dt.Rows.Add(R)
                list_row.Add(R)
            Next
            For j As Integer = 0 To dt.Columns.Count - 1
                Dim col As String = dt.Columns(j).ColumnName
                If col.Length = 4 And col.Substring(0, 1) = "T" Then
                    Dim val As String = dt.Rows(i)(j).ToString
                    Dim arr() As String = val.Split(vbTab)
                    ' The original row keeps the first entry, and copy k-1 gets entry k; a cell
                    ' with fewer entries leaves the later copies empty.
                    dt.Rows(i)(col) = arr(0).Trim
                    For k As Integer = 1 To arr.Length - 1
                        list_row(k - 1)(col) = arr(k).Trim
                    Next


                End If
            Next
        Next
        ' Copies come after their original in order of Idx, so Idx 1 is filled before Idx 2 reads
        ' it and an empty cell repeats the last entry above it, all the way down.
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim idx_r As Integer = dt.Rows(i)("Idx")
            If idx_r > 0 Then
                For j As Integer = 0 To dt.Columns.Count - 1
                    Dim col As String = dt.Columns(j).ColumnName
                    If col.Length = 4 And col.Substring(0, 1) = "T" Then
                        If dt.Rows(i)(j).ToString = "" Then
                            Dim ID_lop As Integer = dt.Rows(i)("ID_lop")
                            Dim ID_nhip As Integer = dt.Rows(i)("PLAN_NhipHoc_ID")
                            Dim chuyen_nganh As String = dt.Rows(i)("Nhom_chuyen_nganh").ToString
                            ' The line above is found by the same class, range and group with Idx
                            ' one lower; with no match the cell stays empty.
                            Dim arr() As DataRow = dt.Select("ID_lop='" & ID_lop & "' AND PLAN_NhipHoc_ID='" & ID_nhip & "' AND Nhom_chuyen_nganh='" & chuyen_nganh & "' AND Idx='" & idx_r - 1 & "'")
                            If arr.Length > 0 Then
                                dt.Rows(i)(col) = arr(0)(col)
                            End If
                        End If
                    End If
                Next
            End If
        Next
        Dim dv As DataView = dt.DefaultView
        ' The sort puts each original row (Idx 0) above its copies in Idx order, grouped by class,
        ' start week and group.
        dv.Sort = "Ten_lop,PLAN_NhipHoc_Tu_tuan,Nhom_chuyen_nganh,Idx"
        Return dv.ToTable
    End Function
    ''' <summary>
    ''' Opens a color tag for the STT-th subject, wrapping around the list by Mod; the red fallback
    ''' applies only to an empty list.
    ''' </summary>
    Private Function GetColorBySTT(STT As Integer) As String
        If _ColorName.Length > 0 Then
            Return "<color=" & _ColorName(STT Mod _ColorName.Length) & ">"
        Else
            Return "<color=red>"
        End If
    End Function
    ''' <summary>
    ''' Returns a background color for STT by the same wrap-around; "red" is returned when
    ''' _ColorName is empty.
    ''' </summary>
    Private Function GetColorNameBySTT(STT As Integer) As String
        If _ColorName.Length > 0 Then
            Return _ColorName_BackGround(STT Mod _ColorName_BackGround.Length)
        Else
            Return "red"
        End If
    End Function

    ''' <summary>
    ''' Merges the events of every numeric class ID into the first table returned. Returns an empty
    ''' table when no ID is numeric.
    ''' </summary>
    Public Function SuKienLop(ID_lops As String, Ky_dang_ky As Integer) As DataTable
        Dim ids As New List(Of Integer)
        Dim arr() As String = ID_lops.Split(",")
        Dim dt As DataTable = Nothing
        For i As Integer = 0 To arr.Length - 1
            Dim ID_lop As String = arr(i)
            If IsNumeric(ID_lop) Then
                ' The DAL is called once per numeric ID, and the first table returned becomes the
                ' result.
                Dim dt_lop As DataTable = New PLAN_SukiensTinChi_TC_DAL().SelectByLopHanhChinh(ID_lop, Ky_dang_ky)
                If IsNothing(dt) Then
                    dt = dt_lop
                Else
                    For number As Integer = 0 To dt_lop.Rows.Count - 1
                        ' ImportRow copies each row into the first table, so the result has the
                        ' first table's columns.
                        dt.ImportRow(dt_lop.Rows(number))
                    Next
                End If
            End If
        Next
        ' No ID is numeric: class 0 has no events, and its table has the columns.
        If IsNothing(dt) Then dt = New PLAN_SukiensTinChi_TC_DAL().SelectByLopHanhChinh(0, Ky_dang_ky)
        Return dt

    End Function
    ''' <summary>
    ''' Lấy nhóm lớp theo lớp học
    ''' </summary>
    Public Function NhomLop(ID_lops As String, Ky_dang_ky As Integer) As DataTable
        ' Merges SelectSoNhom results of each numeric class ID in the same way as SuKienLop, but
        ' returns Nothing when no ID is numeric.
        Dim ids As New List(Of Integer)
        Dim arr() As String = ID_lops.Split(",")
        Dim dt As DataTable = Nothing
        For i As Integer = 0 To arr.Length - 1
            Dim ID_lop As String = arr(i)
            If IsNumeric(ID_lop) Then
                Dim dt_lop As DataTable = New PLAN_SukiensTinChi_TC_DAL().SelectSoNhom(ID_lop, Ky_dang_ky)
                If IsNothing(dt) Then
                    dt = dt_lop
                Else
                    For number As Integer = 0 To dt_lop.Rows.Count - 1
                        dt.ImportRow(dt_lop.Rows(number))
                    Next
                End If
            End If
        Next
        Return dt
    End Function
End Class
