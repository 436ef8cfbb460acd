' Loads a term's credit classes from the database, turns each row into a LopTinChiModel and keeps
' them in a list that callers read, filter or replace. Each constructor runs one query, converts
' the rows through Converting, adds them through AddLopTinChi so each model's Index matches its
' list position, then calls FillTuanTrongDot. That step loads a per-term week mapping table into a
' field that ConvertToTuanInDB later reads, so a constructor or FillTuanTrongDot must run before
' ConvertToTuanInDB. Other members write a teacher id back to the database and pass event-copy
' requests to the data access layer.
Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Bussines
Public Class LopTinChi_SYVEREL
    ''' <summary>
    ''' The list this object owns; positions line up with each model's Index as long as models are
    ''' added only through AddLopTinChi.
    ''' </summary>
    Dim listLopTinChi As New List(Of LopTinChiModel)
    ''' <summary>
    ''' Week mapping table for the term, null until FillTuanTrongDot loads it; ConvertToTuanInDB
    ''' reads its Tuan_thu_trong_dot and Tuan_thu columns.
    ''' </summary>
    Dim mdtTuTuanDenTuanTrongDot As Data.DataTable
    ''' <summary>
    ''' Loads the term's classes for a week range; rows that fail to convert come back as Nothing
    ''' and are skipped instead of stopping the load.
    ''' </summary>
    Public Sub New(ByVal Ky_dang_ky As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer)
        Dim da As New DataAccess.LopTinChi_DataAccess
        Dim dt As Data.DataTable = da.HienThi_TELVILIOLopTinChi_DanhSach_TKB_TuanThu(Ky_dang_ky, Tu_tuan, Den_tuan)
        For Each dr As Data.DataRow In dt.Rows
            Dim newObj As LopTinChiModel = Converting(dr)
            If Not IsNothing(newObj) Then
                If newObj.ID_lop_tc = 2181 Then
                    newObj.ID_lop_tc = 2181
                End If
                AddLopTinChi(newObj)
            End If
        Next
        FillTuanTrongDot(Ky_dang_ky)
    End Sub

    ''' <summary>
    ''' Same convert, add and fill sequence as the week-range constructor, with the query also
    ''' bounded by a start and end year.
    ''' </summary>
    Public Sub New(ByVal Ky_dang_ky As Integer, ByVal Tu_nam As Integer, ByVal Den_nam As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer)
        Dim da As New DataAccess.LopTinChi_DataAccess
        Dim dt As Data.DataTable = da.HienThi_TELVILIOLopTinChi_DanhSach_TKB_TuanThu(Ky_dang_ky, Tu_nam, Den_nam, Tu_tuan, Den_tuan)
        For Each dr As Data.DataRow In dt.Rows
            Dim newObj As LopTinChiModel = Converting(dr)
            If Not IsNothing(newObj) Then
                If newObj.ID_lop_tc = 2181 Then
                    newObj.ID_lop_tc = 2181
                End If
                AddLopTinChi(newObj)
            End If
        Next
        FillTuanTrongDot(Ky_dang_ky)
    End Sub

    ''' <summary>
    ''' Loads the term's classes filtered by system, faculty, cohort and major ids, then runs the
    ''' same convert, add and fill sequence.
    ''' </summary>
    Public Sub New(ByVal Ky_dang_ky As Integer, ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer, ByVal Tu_ngay As Date, ByVal Den_ngay As Date)
        Dim da As New DataAccess.LopTinChi_DataAccess
        Dim dt As Data.DataTable = da.HienThi_TELVILIOLopTinChi_DanhSach_TKB_TheoPhamVi(Ky_dang_ky, ID_he, ID_khoa, Khoa_hoc, ID_chuyen_nganh)
        For Each dr As Data.DataRow In dt.Rows
            Dim newObj As LopTinChiModel = Converting(dr)
            If Not IsNothing(newObj) Then
                If newObj.ID_lop_tc = 2181 Then
                    newObj.ID_lop_tc = 2181
                End If
                AddLopTinChi(newObj)
            End If
        Next
        FillTuanTrongDot(Ky_dang_ky)
    End Sub
    ''' <summary>
    ''' A null model is ignored, so Index numbering stays unbroken: the first model added gets 0,
    ''' the second 1, and so on.
    ''' </summary>
    Public Sub AddLopTinChi(ByVal obj As LopTinChiModel)
        If IsNothing(obj) Then
            Exit Sub
        End If
        ' Count is read before Add, so Index equals the position the model is about to take.
        obj.Index = listLopTinChi.Count
        listLopTinChi.Add(obj)
    End Sub
    ''' <summary>
    ''' The week table is fetched only while the field is null, so later calls reuse the table
    ''' loaded for the first term passed. Each model's in-period weeks are then set equal to its
    ''' stored weeks: Tu_tuan 3 and Den_tuan 10 give Tu_tuan_trong_dot 3 and Den_tuan_trong_dot 10.
    ''' </summary>
    Public Sub FillTuanTrongDot(ByVal Ky_dang_ky As Integer)
        If IsNothing(mdtTuTuanDenTuanTrongDot) Then
            Dim pr(0) As SqlClient.SqlParameter
            pr(0) = New SqlClient.SqlParameter("@Ky_dang_ky", Ky_dang_ky)
            ' Stored procedure call with the term as its only parameter, using the connection
            ' layer's cache with the slow expiry setting.
            mdtTuTuanDenTuanTrongDot = TELVILIOConnect.Connect.SelectTableSP("PLAN_KeHoachTuan_LoadTuanTrongDot_ByKyDangKy_PCQ", pr, False, CacheConnect.CacheExpiryTime.Slow)
        End If
        For Each _model In listLopTinChi
            _model.Tu_tuan_trong_dot = _model.Tu_tuan
            _model.Den_tuan_trong_dot = _model.Den_tuan
        Next
    End Sub
    ''' <summary>
    ''' Maps in-period weeks back to stored weeks by comparing the text of each table row with the
    ''' class's values. For example, a row with Tuan_thu_trong_dot 2 and Tuan_thu 27 turns
    ''' Tu_tuan_trong_dot 2 into Tu_tuan 27. If no row matches, Tu_tuan and Den_tuan keep their
    ''' values. If a matching row's Tuan_thu is not numeric, the in-period week itself is copied.
    ''' Throws if the table was never loaded.
    ''' </summary>
    Public Sub ConvertToTuanInDB(ByVal lopTinChi As TELVILIOLopTinChi)

        ' The loop does not stop at a match, so when several rows share a week number the last one
        ' wins.
        For index = 0 To mdtTuTuanDenTuanTrongDot.Rows.Count - 1
            If mdtTuTuanDenTuanTrongDot.Rows(index)("Tuan_thu_trong_dot").ToString = lopTinChi.Tu_tuan_trong_dot.ToString Then
                lopTinChi.Tu_tuan = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(index)("Tuan_thu")), mdtTuTuanDenTuanTrongDot.Rows(index)("Tuan_thu"), lopTinChi.Tu_tuan_trong_dot)
            End If
            If mdtTuTuanDenTuanTrongDot.Rows(index)("Tuan_thu_trong_dot").ToString = lopTinChi.Den_tuan_trong_dot.ToString Then
                lopTinChi.Den_tuan = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(index)("Tuan_thu")), mdtTuTuanDenTuanTrongDot.Rows(index)("Tuan_thu"), lopTinChi.Den_tuan_trong_dot)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds one model from a row. Numeric fields fall back to 0 when their text is not numeric,
    ''' and optional columns are read only if the result set has them, so the three queries can
    ''' return different column sets. Any exception, such as a missing required column or a failed
    ''' conversion, returns Nothing, and the constructors skip that row.
    ''' </summary>
    Private Function Converting(dr As Data.DataRow) As LopTinChiModel
        Try
            Dim obj As New LopTinChiModel
            ' IIf evaluates both branches, so the column value is read even when the fallback 0 is
            ' used; conversion to the property's type happens on assignment.
            obj.ID_lop_tc = IIf(IsNumeric(dr("ID_lop_tc").ToString), dr("ID_lop_tc"), 0)
            obj.ID_lop_lt = IIf(IsNumeric(dr("ID_lop_lt").ToString), dr("ID_lop_lt"), 0)
            obj.ID_cb = IIf(Not String.IsNullOrEmpty(dr("ID_cb").ToString), dr("ID_cb"), "")
            obj.ID_mon = IIf(IsNumeric(dr("ID_mon").ToString), dr("ID_mon"), 0)
            obj.ID_mon_tc = IIf(IsNumeric(dr("ID_mon_tc").ToString), dr("ID_mon_tc"), 0)
            obj.Den_tuan = IIf(IsNumeric(dr("Den_tuan").ToString), dr("Den_tuan"), 0)
            obj.Tu_tuan = IIf(IsNumeric(dr("Tu_tuan").ToString), dr("Tu_tuan"), 0)
            obj.So_tiet_tuan = IIf(IsNumeric(dr("So_tiet_tuan").ToString), dr("So_tiet_tuan"), 0)
            ' Sessions per week are the periods divided by 5: 15 periods give 3, and 12 give 2.4
            ' before any conversion to the property's type.
            obj.So_buoi_tuan = obj.So_tiet_tuan / 5

            obj.STT_lop = IIf(IsNumeric(dr("STT_lop").ToString), dr("STT_lop"), 0)
            ' STT_lop_lt copies STT_lop only for rows tied to a theory class (ID_lop_lt above 0);
            ' otherwise it is 0.
            If obj.ID_lop_lt > 0 Then
                obj.STT_lop_lt = IIf(IsNumeric(dr("STT_lop")), dr("STT_lop"), 0)
            Else
                obj.STT_lop_lt = 0
            End If

            obj.Ten_lop_tc = dr("Ten_lop_tc").ToString

            obj.Ten_mon = dr("Ten_mon").ToString
            obj.So_sv = IIf(IsNumeric(dr("So_sv_max").ToString), dr("So_sv_max"), 0)
            ' Both id columns are parsed as comma lists of positive integers, so "5,0,x,12"
            ' becomes [5, 12].
            obj.ID_dts = GetListID_dtFromString(dr("ID_dts").ToString)
            obj.ID_lops = GetListID_dtFromString(dr("ID_lops").ToString)
            obj.Ho_ten = dr("Ho_ten").ToString
            obj.Ky_hieu = dr("Ky_hieu").ToString
            ' The value is assigned only when its text is not empty; a DBNull value also has empty
            ' text, so it leaves IsMonChung at its default.
            If Not String.IsNullOrEmpty(dr("IsMonChung").ToString) Then
                obj.IsMonChung = dr("IsMonChung")
            End If
            ' Each block below reads its column only when present, so a query that omits it leaves
            ' the model's default.
            If dr.Table.Columns.Contains("Nhom_tu_chon") Then
                obj.Nhom_tu_chon = IIf(IsNumeric(dr("Nhom_tu_chon")), dr("Nhom_tu_chon"), 0)
            End If

            If dr.Table.Columns.Contains("Ca_hoc") Then
                ' A missing or non-numeric shift gives -1, not the 0 used for other numeric
                ' fields.
                obj.ID_ca = IIf(IsNumeric(dr("Ca_hoc")), dr("Ca_hoc"), -1)
            End If

            If dr.Table.Columns.Contains("So_tin_chi") Then
                obj.So_tin_chi = IIf(IsNumeric(dr("So_tin_chi")), dr("So_tin_chi"), 0)
            End If
            If dr.Table.Columns.Contains("Ly_thuyet") Then
                If Not String.IsNullOrEmpty(dr("Ly_thuyet").ToString) Then
                    obj.Ly_thuyet = dr("Ly_thuyet").ToString
                End If
            End If
            If dr.Table.Columns.Contains("Thuc_hanh") Then
                If Not String.IsNullOrEmpty(dr("Thuc_hanh").ToString) Then
                    obj.Thuc_hanh = dr("Thuc_hanh").ToString
                End If
            End If
            If dr.Table.Columns.Contains("Bai_tap") Then
                If Not String.IsNullOrEmpty(dr("Bai_tap").ToString) Then
                    obj.Bai_tap = dr("Bai_tap").ToString
                End If
            End If
            If dr.Table.Columns.Contains("Bai_tap_lon") Then
                If Not String.IsNullOrEmpty(dr("Bai_tap_lon").ToString) Then
                    obj.Bai_tap_lon = dr("Bai_tap_lon").ToString
                End If
            End If

            If dr.Table.Columns.Contains("Thuc_tap") Then
                If Not String.IsNullOrEmpty(dr("Thuc_tap").ToString) Then
                    obj.Thuc_tap = dr("Thuc_tap").ToString
                End If
            End If
            If dr.Table.Columns.Contains("Tu_chon") Then
                If Not String.IsNullOrEmpty(dr("Tu_chon").ToString) Then
                    obj.Tu_chon = dr("Tu_chon").ToString
                End If
            End If
            If dr.Table.Columns.Contains("Tu_hoc") Then
                If Not String.IsNullOrEmpty(dr("Tu_hoc").ToString) Then
                    obj.Tu_hoc = dr("Tu_hoc").ToString
                End If
            End If
            If dr.Table.Columns.Contains("Thao_luan") Then
                If Not String.IsNullOrEmpty(dr("Thao_luan").ToString) Then
                    obj.Thao_luan = dr("Thao_luan").ToString
                End If
            End If
            If dr.Table.Columns.Contains("Thi_nghiem") Then
                If Not String.IsNullOrEmpty(dr("Thi_nghiem").ToString) Then
                    obj.Thi_nghiem = dr("Thi_nghiem").ToString
                End If
            End If
            If dr.Table.Columns.Contains("Tich_hop") Then
                If Not String.IsNullOrEmpty(dr("Tich_hop").ToString) Then
                    obj.Tich_hop = dr("Tich_hop").ToString
                End If
            End If
            If dr.Table.Columns.Contains("Kiem_tra") Then
                If Not String.IsNullOrEmpty(dr("Kiem_tra").ToString) Then
                    obj.Kiem_tra = dr("Kiem_tra").ToString
                End If
            End If

            If dr.Table.Columns.Contains("So_tiet_da_xep") Then
                obj.So_tiet_da_xep = IIf(IsNumeric(dr("So_tiet_da_xep")), dr("So_tiet_da_xep"), 0)
            End If
            If dr.Table.Columns.Contains("Ten_ca_hoc") Then
                If dr("Ten_ca_hoc").ToString <> "" Then
                    obj.Ca_hoc = dr("Ten_ca_hoc")
                End If

            End If

            ' Unlike the neighbouring fields, this value is assigned without an empty check.
            If dr.Table.Columns.Contains("isThuc_hanh") Then
                obj.isThuc_hanh = dr("isThuc_hanh")
            End If

            If dr.Table.Columns.Contains("Si_so") Then
                If dr("Si_so").ToString <> "" Then
                    obj.Si_so = dr("Si_so")
                End If
            End If
            If dr.Table.Columns.Contains("So_sv_max") Then
                If dr("So_sv_max").ToString <> "" Then
                    obj.So_sv_max = dr("So_sv_max")
                End If
            End If
            If dr.Table.Columns.Contains("Ky_hieu_lop_tc") Then
                If dr("Ky_hieu_lop_tc").ToString <> "" Then
                    obj.Ky_hieu_lop_tc = dr("Ky_hieu_lop_tc").ToString
                End If
            End If
            If dr.Table.Columns.Contains("Ghi_chu") Then
                obj.Ghi_chu = dr("Ghi_chu").ToString
            End If
            If dr.Table.Columns.Contains("Hoc_ky_vao_diem") Then
                obj.Hoc_ky_vao_diem = IIf(IsNumeric(dr("Hoc_ky_vao_diem")), dr("Hoc_ky_vao_diem"), 0)
            End If
            If dr.Table.Columns.Contains("Nam_hoc_vao_diem") Then
                obj.Nam_hoc_vao_diem = dr("Nam_hoc_vao_diem").ToString
            End If
            If dr.Table.Columns.Contains("isHien_thi_tren_cong") Then
                obj.isHien_thi_tren_cong = dr("isHien_thi_tren_cong").ToString
            End If

            If dr.Table.Columns.Contains("Ten_viet_tat") Then
                If Not String.IsNullOrEmpty(dr("Ten_viet_tat").ToString) Then
                    obj.Ten_viet_tat = dr("Ten_viet_tat").ToString
                End If
            End If
            If dr.Table.Columns.Contains("ID_co_so_dao_tao") Then
                If Not String.IsNullOrEmpty(dr("ID_co_so_dao_tao").ToString) Then
                    obj.ID_co_so_dao_tao = dr("ID_co_so_dao_tao").ToString
                End If
            End If
            If dr.Table.Columns.Contains("ID_khoa_mon") Then
                If Not String.IsNullOrEmpty(dr("ID_khoa_mon").ToString) Then
                    obj.ID_khoa_mon = dr("ID_khoa_mon").ToString
                End If
            End If
            If dr.Table.Columns.Contains("isLockDiemThi") Then
                If Not String.IsNullOrEmpty(dr("isLockDiemThi").ToString) Then
                    obj.isLockDiemThi = dr("isLockDiemThi").ToString
                End If
            End If
            Return obj
        Catch ex As Exception

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Splits on commas and keeps numeric entries above zero; an empty string gives an empty list.
    ''' An entry such as "1.5" passes IsNumeric but makes Int32.Parse throw, and inside Converting
    ''' that drops the whole row.
    ''' </summary>
    Public Function GetListID_dtFromString(ByVal ID_dts As String) As List(Of Integer)
        Dim list_ID_dts As String() = ID_dts.Split(CChar(","))
        Dim _list As New List(Of Integer)
        For index = 0 To list_ID_dts.Length - 1
            If IsNumeric(list_ID_dts(index)) Then
                If Int32.Parse(list_ID_dts(index)) > 0 Then
                    _list.Add(list_ID_dts(index))
                End If
            End If
        Next
        Return _list
    End Function
    ''' <summary>
    ''' Applies the same rule as GetListID_dtFromString: comma-separated, numeric and above zero.
    ''' </summary>
    Public Function GetListID_lopFromString(ByVal ID_lops As String) As List(Of Integer)
        Dim list_ID_lops As String() = ID_lops.Split(CChar(","))
        Dim _list As New List(Of Integer)
        For index = 0 To list_ID_lops.Length - 1
            If IsNumeric(list_ID_lops(index)) Then
                If Int32.Parse(list_ID_lops(index)) > 0 Then
                    _list.Add(list_ID_lops(index))
                End If
            End If
        Next
        Return _list
    End Function
    ''' <summary>
    ''' Returns the internal list itself, so changes a caller makes to it also change this object's
    ''' state.
    ''' </summary>
    Public Function GetListLopTinChi() As List(Of LopTinChiModel)
        Return listLopTinChi
    End Function
    ''' <summary>
    ''' Returns a new list of the classes whose ID_dts contains the id; the models in it are the
    ''' same objects as in the internal list.
    ''' </summary>
    Public Function GetListLopTinChi(ByVal ID_dt As Integer) As List(Of LopTinChiModel)
        Return listLopTinChi.Where(Function(x) x.ID_dts.Contains(ID_dt)).ToList
    End Function

    ''' <summary>
    ''' The setter replaces the list as a whole and does not renumber Index on the new models.
    ''' </summary>
    Public Property GetSetListLopTinChi() As List(Of LopTinChiModel)
        Get
            Return listLopTinChi
        End Get
        Set(ByVal value As List(Of LopTinChiModel))
            listLopTinChi = value
        End Set
    End Property
    ''' <summary>
    ''' Returns 0 without touching the database when ID_cb is not a whole number that fits a Long;
    ''' otherwise it returns Connect.Execute's result. Parsing first means only the numeric id goes
    ''' into the SQL text.
    ''' </summary>
    Public Function UpdateGiaoVien(ByVal lopTinchi As LopTinChiModel, ByVal ID_cb As String) As Integer
        Dim idCanBo As Long
        If Not Long.TryParse(ID_cb, idCanBo) Then
            Return 0
        End If
        Return Connect.Execute("Update PLAN_Loptinchi_tc set Id_cb=" & idCanBo.ToString & " where ID_lop_tc=" & lopTinchi.ID_lop_tc)
    End Function
    ''' <summary>
    ''' The three copy methods each pass the source and target class ids to a new data-access object
    ''' and differ only in which of its methods they call.
    ''' </summary>
    Public Sub CopySuKien(ID_lop_tc_copy As Integer, ID_lop_tc_paste As Integer)
        Dim oData As New TELVILIO.DataAccess.LopTinChi_DataAccess
        oData.CopySuKien(ID_lop_tc_copy, ID_lop_tc_paste)
    End Sub
    Public Sub CopySuKien_DoiBuoi(ID_lop_tc_copy As Integer, ID_lop_tc_paste As Integer)
        Dim oData As New TELVILIO.DataAccess.LopTinChi_DataAccess
        oData.CopySuKien_DoiBuoi(ID_lop_tc_copy, ID_lop_tc_paste)
    End Sub
    Public Sub CopySuKien_DoiCapTiet(ID_lop_tc_copy As Integer, ID_lop_tc_paste As Integer)
        Dim oData As New TELVILIO.DataAccess.LopTinChi_DataAccess
        oData.CopySuKien_DoiCapTiet(ID_lop_tc_copy, ID_lop_tc_paste)
    End Sub
End Class
End Namespace
