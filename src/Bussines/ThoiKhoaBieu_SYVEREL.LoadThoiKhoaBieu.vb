' Builds the timetable tables that the scheduling screens bind to. LoadThoiKhoaBieu_TheoPhamVi
' makes one row per credit class from bllLopTinChi.GetListLopTinChi. It adds subject, department,
' faculty and class-name lookups, and fills one column per weekday from the events in mlistSuKien,
' so mlistSuKien, Thu_bat_dau and Thu_ket_thuc must be set before it runs. The other loaders read
' a stored procedure for a department, week, faculty or the whole school. Except for the ChiTiet
' variant, they pass the rows to XuLyThoiKhoaBieu, which folds rows of the same class into one row
' and labels practice groups with their theory class name. LoadThoiKhoaBieu repeats that merge
' inline over fewer fields.
Imports TELVILIOConnect
Imports TELVILIO.Objects
Imports System.Data.SqlClient
Imports TELVILIO.DBManager

Namespace Bussines
Partial Public Class ThoiKhoaBieu_SYVEREL

#Region "Public methods"

    ''' <summary>
    ''' Returns a new table with one row per credit class, in the order GetListLopTinChi yields
    ''' them. Weekday cells hold period ranges and rooms, and Con_lai shows how many weekly sessions
    ''' still have no scheduled event.
    ''' </summary>
    Public Function LoadThoiKhoaBieu_TheoPhamVi() As DataTable
        Try
            ' Starts empty on every call and receives each class as its row is added, so
            ' afterwards it lists exactly the classes in the returned table.
            mListAddedLopTinChi = New List(Of LopTinChiModel)
            'Load du lieu nen: lop, mon, to giang day
            Dim dtMon As DataTable = Connect.SelectTable("Select m.ID_mon,m.Ten_viet_tat, ISNULL(m.ID_bm,0) AS ID_bm,bm.Bo_mon,k.Ten_khoa,ISNULL(k.ID_khoa,0) AS ID_khoa 
FROM dmMonHoc m JOIN dmBomon bm ON m.ID_bm= bm.ID_bm 
LEFT JOIN dmKhoa k ON k.ID_khoa = bm.ID_khoa", False, CacheConnect.CacheExpiryTime.VeryShort)

            ' Ordered by Ten_lop so the class names joined below come out alphabetically.
            Dim dtLop As DataTable = Connect.SelectTable("Select ID_lop,ID_dt,Ten_lop FROM STU_Lop ORDER BY Ten_lop", False, CacheConnect.CacheExpiryTime.VeryShort)
            'Tao cau truc table thoi khoa bieu
            Dim dtTKB As New DataTable
            Dim countXep As Integer = (From x In mlistSuKien Where x.isXep = True And x.Tu_tuan <= mTuan_thu And x.Den_tuan >= mTuan_thu).Count

            dtTKB.Columns.Add("Chon", GetType(Boolean))
            dtTKB.Columns.Add("STT", GetType(Integer))
            dtTKB.Columns.Add("STT_lop", GetType(Integer))
            dtTKB.Columns.Add("ID_mon", GetType(Integer))
            dtTKB.Columns.Add("ID_khoa", GetType(Integer))
            dtTKB.Columns.Add("ID_bm", GetType(Integer))
            dtTKB.Columns.Add("Bo_mon", GetType(String))
            dtTKB.Columns.Add("Ten_khoa", GetType(String))
            dtTKB.Columns.Add("Ten_viet_tat", GetType(String))
            dtTKB.Columns.Add("ID_cb", GetType(String))
            dtTKB.Columns.Add("ID_mon_tc", GetType(Integer))
            dtTKB.Columns.Add("ID_lop_tc", GetType(Integer))
            dtTKB.Columns.Add("ID_lop_lt", GetType(Integer))
            dtTKB.Columns.Add("So_tiet_tuan", GetType(Integer))
            dtTKB.Columns.Add("So_buoi_tuan", GetType(Integer))
            dtTKB.Columns.Add("Con_lai", GetType(Integer))
            dtTKB.Columns.Add("ID_dts", GetType(String))
            dtTKB.Columns.Add("ID_lops", GetType(String))
            dtTKB.Columns.Add("Ho_ten", GetType(String))
            dtTKB.Columns.Add("Ten_mon", GetType(String))
            dtTKB.Columns.Add("Ten_lop_tc", GetType(String))
            dtTKB.Columns.Add("Ky_hieu", GetType(String))
            dtTKB.Columns.Add("isMonChung", GetType(Boolean))
            dtTKB.Columns.Add("Ten_lop", GetType(String))
            dtTKB.Columns.Add("Nhom_th", GetType(String))
            dtTKB.Columns.Add("So_sv_max", GetType(Integer))
            dtTKB.Columns.Add("Si_so", GetType(String))
            dtTKB.Columns.Add("So_tin_chi", GetType(Double))
            dtTKB.Columns.Add("Tu_ngay", GetType(Date))
            dtTKB.Columns.Add("Den_ngay", GetType(Date))
            dtTKB.Columns.Add("Ghi_chu", GetType(String))
            dtTKB.Columns.Add("Hoc_ky_vao_diem", GetType(Integer))
            dtTKB.Columns.Add("Nam_hoc_vao_diem", GetType(String))
            dtTKB.Columns.Add("isHien_thi_tren_cong", GetType(Boolean))
            dtTKB.Columns.Add("isLockDiemThi", GetType(Boolean))


            ' One text column per weekday in the inclusive range, e.g. 2 to 7 gives Thu_2 through
            ' Thu_7. Events on days outside the range are ignored further down.
            For i As Integer = Thu_bat_dau To Thu_ket_thuc
                dtTKB.Columns.Add("Thu_" & i, GetType(String))

            Next
            ' STT is the first sort key at the end, and each row gets a distinct value, so the
            ' final order stays the list order.
            Dim stt As Integer = 0
            For Each objLop As LopTinChiModel In bllLopTinChi.GetListLopTinChi
                'Doc du lieu lop tin chi
                Dim userow As DataRow = dtTKB.NewRow
                ' When the subject is not found, the defaults written below remain (0 and empty
                ' strings), and Ten_viet_tat is left null.
                Dim userowMON() As DataRow = dtMon.Select("ID_mon='" & objLop.ID_mon & "'")

                stt = stt + 1
                userow("Chon") = False
                userow("STT") = stt
                userow("STT_lop") = objLop.STT_lop
                userow("ID_mon") = objLop.ID_mon
                userow("ID_bm") = 0
                If userowMON.Length > 0 Then userow("ID_bm") = userowMON(0)("ID_bm")
                userow("Bo_mon") = String.Empty
                userow("ID_khoa") = 0
                userow("Ten_khoa") = String.Empty
                If userowMON.Length > 0 Then userow("Bo_mon") = userowMON(0)("Bo_mon")
                If userowMON.Length > 0 Then userow("ID_khoa") = userowMON(0)("ID_khoa")
                If userowMON.Length > 0 Then userow("Ten_khoa") = userowMON(0)("Ten_khoa")
                If userowMON.Length > 0 Then userow("Ten_viet_tat") = userowMON(0)("Ten_viet_tat").ToString
                userow("ID_cb") = objLop.ID_cb
                userow("ID_mon_tc") = objLop.ID_mon_tc
                userow("ID_lop_tc") = objLop.ID_lop_tc
                userow("ID_lop_lt") = objLop.ID_lop_lt
                userow("So_tiet_tuan") = objLop.So_tiet_tuan
                userow("So_buoi_tuan") = objLop.So_buoi_tuan
                userow("Ho_ten") = objLop.Ho_ten
                userow("Ten_lop_tc") = objLop.Ten_lop_tc
                userow("Ten_mon") = objLop.Ten_mon
                If objLop.isThuc_hanh Then
                    userow("Nhom_th") = "Thực hành"
                Else
                    userow("Nhom_th") = "Lý thuyết"
                End If
                userow("Ky_hieu") = objLop.Ky_hieu
                userow("IsMonChung") = objLop.IsMonChung
                userow("Si_so") = objLop.Si_so
                userow("So_sv_max") = objLop.So_sv_max
                userow("So_tin_chi") = objLop.So_tin_chi
                Dim dsLop As String = String.Empty
                ' The "_" marker lets every ID be prefixed with a comma; the Replace calls then
                ' strip the leading "_,". For example, IDs 3 and 5 give "_,3,5" and then "3,5",
                ' and no IDs give "_" and then "".
                Dim dsDT = "_"
                For Each id_dt As Integer In objLop.ID_dts
                    dsDT = dsDT & "," & id_dt.ToString
                Next
                dsDT = dsDT.Replace("_,", "").Replace("_", "")
                userow("ID_dts") = dsDT
                ' An empty list would make "IN()" an invalid filter, so -1 is substituted only for
                ' the lookup. The stored ID_dts value stays empty.
                If dsDT = "" Then dsDT = "-1"

                Dim dsLops As String = "_"
                For Each id_lop As Integer In objLop.ID_lops
                    dsLops = dsLops & "," & id_lop.ToString
                Next
                dsLops = dsLops.Replace("_,", "").Replace("_", "")
                userow("ID_lops") = dsLops

                'Tra ten lop
                Dim userowDT() As DataRow = dtLop.Select("ID_dt IN(" & dsDT & ")")
                ' Joins the names of all classes whose ID_dt is in the list with commas, e.g.
                ' "A1,A2".
                For j As Integer = 0 To userowDT.Length - 1
                    If dsLop = String.Empty Then
                        dsLop = userowDT(j)("Ten_lop").ToString
                    Else
                        dsLop = dsLop & "," & userowDT(j)("Ten_lop").ToString
                    End If

                Next

                userow("Ten_lop") = dsLop

                'Load ghi chu
                userow("Ghi_chu") = objLop.Ghi_chu

                'Hoc ky vao diem & nam hoc
                userow("Hoc_ky_vao_diem") = objLop.Hoc_ky_vao_diem
                userow("Nam_hoc_vao_diem") = objLop.Nam_hoc_vao_diem
                userow("isHien_thi_tren_cong") = objLop.isHien_thi_tren_cong
                userow("isLockDiemThi") = objLop.isLockDiemThi

                'Xu lý xep tiet
                Dim Con_lai As Integer = objLop.So_buoi_tuan - (From x In mlistSuKien Where x.ID_lop_tc = objLop.ID_lop_tc And x.isXep = True).Count
                ' Subtracts the scheduled events of this class across all weeks from the weekly
                ' session count, e.g. 3 sessions with 2 scheduled gives 1. Negative results become
                ' null, and the next line also blanks 0, so only a positive remainder is shown.
                userow("Con_lai") = IIf(Con_lai < 0, DBNull.Value, Con_lai)
                If userow("Con_lai").ToString = "0" Then userow("Con_lai") = DBNull.Value
                Dim listsukien As List(Of Su_kienModel) = (From x In mlistSuKien Where x.ID_lop_tc = objLop.ID_lop_tc).ToList
                ' Takes every event of the class, scheduled or not, without a week filter.
                For Each objSK As Su_kienModel In (From x In mlistSuKien Where x.ID_lop_tc = objLop.ID_lop_tc).ToList
                    If objSK.Thu >= Thu_bat_dau And objSK.Thu <= Thu_ket_thuc Then
                        ' Tiet is zero-based, so Tiet 0 with So_tiet 3 gives "1-3", followed by ",
                        ' room" when a room is set. A second event on the same day is appended
                        ' after "; ".
                        userow("Thu_" & objSK.Thu) = IIf(userow("Thu_" & objSK.Thu).ToString <> String.Empty, userow("Thu_" & objSK.Thu).ToString & "; ", "") & objSK.Tiet + 1 & "-" & (objSK.Tiet + objSK.So_tiet) & IIf(objSK.ID_phong > 0, ", " & objSK.So_phong, "")
                        ' Unset dates compare equal to Nothing and are skipped. Otherwise each
                        ' event in the day range overwrites the dates, so the last such event
                        ' wins.
                        If objSK.Tu_ngay <> Nothing Then
                            userow("Tu_ngay") = objSK.Tu_ngay
                        End If
                        If objSK.Den_ngay <> Nothing Then
                            userow("Den_ngay") = objSK.Den_ngay
                        End If

                    End If
                Next
                mListAddedLopTinChi.Add(objLop)
                dtTKB.Rows.Add(userow)
            Next
            Dim dv As DataView = dtTKB.DefaultView
            ' ToTable returns a new sorted copy, so the caller gets that copy rather than dtTKB as
            ' built.
            dv.Sort = "STT, STT_lop, Ten_mon,ID_lop_tc,ID_lop_lt,Ten_lop_tc,Nhom_th"
            dtTKB = dv.ToTable

            Return dtTKB

        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Loads the semester timetable of one department and merges it through XuLyThoiKhoaBieu.
    ''' </summary>
    Public Function LoadThoiKhoaBieu_BoMon(ByVal ID_bm As Integer, ByVal Ky_dang_ky As Integer) As DataTable
        Try
            'Load cac su kien trong tuan duoc chon
            Dim Params(1) As SqlParameter
            Params(0) = New SqlParameter("@ID_bm", ID_bm)
            Params(1) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            Dim dtData As DataTable = Connect.SelectTableSP("PLAN_ThoiKhoaBieu_LoadByBoMon", Params, False, CacheConnect.CacheExpiryTime.VeryShort)
            'Xu ly thoi khoa bieu
            Return XuLyThoiKhoaBieu(dtData)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Loads the events of one week in the registration term and merges them through
    ''' XuLyThoiKhoaBieu.
    ''' </summary>
    Public Function LoadThoiKhoaBieu_Tuan(ByVal Tuan_thu As Integer, ByVal Ky_dang_ky As Integer) As DataTable
        Try
            'Load cac su kien trong tuan duoc chon
            Dim Params(1) As SqlParameter
            Params(0) = New SqlParameter("@Tuan_thu", Tuan_thu)
            Params(1) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            Dim dtData As DataTable = Connect.SelectTableSP("PLAN_ThoiKhoaBieu_LoadByTuanThu", Params, False, CacheConnect.CacheExpiryTime.VeryShort)

            'Xu ly thoi khoa bieu
            Return XuLyThoiKhoaBieu(dtData)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Loads one faculty's timetable for the term, merged through XuLyThoiKhoaBieu.
    ''' </summary>
    Public Function LoadThoiKhoaBieu_Khoa(ByVal ID_khoa As Integer, ByVal Ky_dang_ky As Integer) As DataTable
        Try
            'Load cac su kien trong tuan duoc chon
            Dim Params(1) As SqlParameter
            Params(0) = New SqlParameter("@ID_khoa", ID_khoa)
            Params(1) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            Dim dtData As DataTable = Connect.SelectTableSP("[dbo].[PLAN_ThoiKhoaBieu_LoadByKhoa]", Params, False, CacheConnect.CacheExpiryTime.VeryShort)

            'Xu ly thoi khoa bieu
            Return XuLyThoiKhoaBieu(dtData)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Loads the whole school's timetable for the term, merged through XuLyThoiKhoaBieu.
    ''' </summary>
    Public Function LoadThoiKhoaBieu_ToanTruong(ByVal Ky_dang_ky As Integer) As DataTable
        Try
            'Load cac su kien trong tuan duoc chon
            Dim Params(0) As SqlParameter
            Params(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            Dim dtData As DataTable = Connect.SelectTableSP("PLAN_ThoiKhoaBieu_LoadToanTruong", Params, False, CacheConnect.CacheExpiryTime.VeryShort)

            'Xu ly thoi khoa bieu
            Return XuLyThoiKhoaBieu(dtData)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the procedure's rows unmerged, one row per event.
    ''' </summary>
    Public Function LoadThoiKhoaBieu_ToanTruong_ChiTiet(ByVal Ky_dang_ky As Integer) As DataTable
        Try
            'Load cac su kien trong tuan duoc chon
            Dim Params(0) As SqlParameter
            Params(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            Dim dtData As DataTable = Connect.SelectTableSP("PLAN_ThoiKhoaBieu_LoadToanTruong_ChiTiet", Params, False, CacheConnect.CacheExpiryTime.VeryShort)


            Return dtData
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Overload keyed by semester and school year, read from a different procedure and merged the
    ''' same way.
    ''' </summary>
    Public Function LoadThoiKhoaBieu_ToanTruong(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
        Try
            'Load cac su kien trong tuan duoc chon
            Dim Params(1) As SqlParameter
            Params(0) = New SqlParameter("@Hoc_ky", Hoc_ky)
            Params(1) = New SqlParameter("@Nam_hoc", Nam_hoc)


            Dim dtData As DataTable = Connect.SelectTableSP("PLAN_ThoiKhoaBieu_LoadToanTruong_HocPhi", Params, False, CacheConnect.CacheExpiryTime.VeryShort)

            'Xu ly thoi khoa bieu
            Return XuLyThoiKhoaBieu(dtData)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region
#Region "Private methods"
    ''' <summary>
    ''' Expects ID, ID_lop_tc, ID_lop_lt, Thu, Tiet, Thoi_gian, So_phong, Tu_ngay, Den_ngay,
    ''' Ten_lop_tc and STT_lop columns. It adds the isRemove column to the table it is given and
    ''' changes that table, then returns a filtered copy.
    ''' </summary>
    Private Function XuLyThoiKhoaBieu(ByVal dt As DataTable) As DataTable
        'Xu ly thoi khoa bieu
        If dt.Columns.Contains("isRemove") = False Then
            dt.Columns.Add("isRemove", GetType(Boolean))
        End If
        ' Clears every flag first, so a table that already carried isRemove starts from a known
        ' state.
        For Each row As DataRow In dt.Rows
            row("isRemove") = False
        Next
        ' Each row that finds another live row with the same ID_lop_tc and ID_lop_lt copies its
        ' values into that row and drops itself. Earlier rows of a group are gone by the time a
        ' later row is processed, so only the last row of each group survives, holding the whole
        ' group's values. For example, three events of one class leave one row whose Thu reads
        ' like "2,4,6".
        For Each row As DataRow In dt.Rows
            Dim ID_lop_tc As Integer = row("ID_lop_tc")
            Dim ID As Integer = row("ID")
            ' A null or non-numeric ID_lop_lt counts as 0, the value the group-name pass treats as
            ' a theory class.
            Dim ID_lop_lt As Integer = IIf(IsNumeric(row("ID_lop_lt")), row("ID_lop_lt"), 0)
            Dim userow() As DataRow = dt.Select("ID_lop_tc='" & ID_lop_tc & "' AND ID_lop_lt='" & ID_lop_lt & "' AND isRemove='False' AND ID NOT IN ('" & ID & "')")
            If userow.Length > 0 Then
                userow(0)("Thu") = userow(0)("Thu").ToString & "," & row("Thu")
                userow(0)("Tiet") = userow(0)("Tiet").ToString & "," & row("Tiet")
                userow(0)("Thoi_gian") = userow(0)("Thoi_gian").ToString & vbCrLf & row("Thoi_gian")
                ' Both sides are padded with commas so only a whole room entry matches. A new room
                ' is added on its own line; a room already present resets the field to this row's
                ' room.
                If Not ("," & userow(0)("So_phong").ToString & ",").Contains("," & row("So_phong").ToString & ",") Then
                    userow(0)("So_phong") = userow(0)("So_phong").ToString & vbCrLf & row("So_phong")
                Else
                    userow(0)("So_phong") = row("So_phong").ToString
                End If

                userow(0)("Tu_ngay") = userow(0)("Tu_ngay").ToString & vbCrLf & row("Tu_ngay").ToString.Trim
                userow(0)("Den_ngay") = userow(0)("Den_ngay").ToString & vbCrLf & row("Den_ngay").ToString.Trim
                row("isRemove") = True
            End If
        Next
        ' Filtering and then calling ToTable drops the merged-away rows into a new table; the
        ' isRemove column is still there.
        Dim dv As DataView = dt.DefaultView
        dv.RowFilter = "isRemove='False'"
        dt = dv.ToTable
        'Ghép tên nhóm TH
        For Each row As DataRow In dt.Rows
            Dim ID As Integer = row("ID")
            Dim ID_lop_tc As Integer = row("ID_lop_tc")
            Dim ID_lop_lt As Integer = IIf(IsNumeric(row("ID_lop_lt")), row("ID_lop_lt"), 0)
            ' Finds the theory row whose ID_lop_tc equals this row's ID_lop_lt. For example, a
            ' practice row with ID_lop_lt 15 and STT_lop 2, whose theory row is named "X", becomes
            ' "X" plus a new line and "(Nhóm TH: 2)".
            Dim userow() As DataRow = dt.Select("ID_lop_tc='" & ID_lop_lt & "' AND ID_lop_lt='0'AND ID NOT IN ('" & ID & "')")
            ' Rows with ID_lop_lt 0 are never renamed.
            If ID_lop_lt > 0 And userow.Length > 0 Then
                row("Ten_lop_tc") = userow(0)("Ten_lop_tc") & vbCrLf & "(Nhóm TH: " & row("STT_lop") & ")"
            End If
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Loads every department's timetable for the term and merges rows of the same class like
    ''' XuLyThoiKhoaBieu. Only Thoi_gian and So_phong are combined; Thu, Tiet and the dates keep the
    ''' surviving row's own values. The result is sorted by subject and class name.
    ''' </summary>
    Public Function LoadThoiKhoaBieu(ByVal Ky_dang_ky As Integer) As DataTable

        Try
            'Load cac su kien trong tuan duoc chon
            Dim Params(0) As SqlParameter
            Params(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            Dim dtData As DataTable = Connect.SelectTableSP("PLAN_ThoiKhoaBieu_LoadByBoMon_All", Params, False, CacheConnect.CacheExpiryTime.VeryShort)
            If dtData.Columns.Contains("isRemove") = False Then
                dtData.Columns.Add("isRemove", GetType(Boolean))
            End If
            For Each row As DataRow In dtData.Rows
                row("isRemove") = False
            Next
            For Each row As DataRow In dtData.Rows
                Dim ID_lop_tc As Integer = row("ID_lop_tc")
                Dim ID As Integer = row("ID")
                Dim ID_lop_lt As Integer = IIf(IsNumeric(row("ID_lop_lt")), row("ID_lop_lt"), 0)
                Dim userow() As DataRow = dtData.Select("ID_lop_tc='" & ID_lop_tc & "' AND ID_lop_lt='" & ID_lop_lt & "' AND isRemove='False' AND ID NOT IN ('" & ID & "')")
                If userow.Length > 0 Then
                    userow(0)("Thoi_gian") = userow(0)("Thoi_gian").ToString & vbCrLf & row("Thoi_gian")
                    ' Compares against the whole accumulated room text, so a room is appended only
                    ' when that text differs from it.
                    If userow(0)("So_phong").ToString <> row("So_phong").ToString Then
                        userow(0)("So_phong") = userow(0)("So_phong").ToString & vbCrLf & row("So_phong")
                    End If

                    row("isRemove") = True
                End If

            Next
            Dim dv As DataView = dtData.DefaultView
            dv.RowFilter = "isRemove='False'"
            dtData = dv.ToTable()
            'Ghép tên nhóm TH
            For Each row As DataRow In dtData.Rows
                Dim ID As Integer = row("ID")
                Dim ID_lop_tc As Integer = row("ID_lop_tc")
                Dim ID_lop_lt As Integer = IIf(IsNumeric(row("ID_lop_lt")), row("ID_lop_lt"), 0)
                Dim userow() As DataRow = dtData.Select("ID_lop_tc='" & ID_lop_lt & "' AND ID_lop_lt='0'AND ID NOT IN ('" & ID & "')")
                If ID_lop_lt > 0 And userow.Length > 0 Then
                    row("Ten_lop_tc") = userow(0)("Ten_lop_tc") & vbCrLf & "(Nhóm TH: " & row("STT_lop") & ")"
                End If
            Next
            Dim dvv As DataView = dtData.DefaultView
            ' Sorting happens after the group names are built, so practice groups sort by their
            ' new combined names.
            dvv.Sort = "Ten_mon,Ten_lop_tc"
            Return dvv.ToTable
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

End Class
End Namespace
