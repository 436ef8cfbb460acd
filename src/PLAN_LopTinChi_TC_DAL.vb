''' <summary>
''' Credit classes in PLAN_LopTinChi_TC, their terms through PLAN_MonTinChi_TC, and their exam dates
''' in PLAN_LopTinChi_KeHoachThi. An administrative class belongs to a credit class when its ID is
''' in the class's comma-separated ID_lops.
''' </summary>
Public Class PLAN_LopTinChi_TC_DAL
    ''' <summary>
    ''' All the selects share these columns. A NULL ID_cb reads as 0, and Insert stores 0 as NULL,
    ''' so a class without a lecturer keeps 0 through a load and a save. A NULL Ghi_chu reads as "".
    ''' </summary>
    Private Const SQL_COLUMNS As String = "ltc.ID_lop_tc, ltc.ID_mon_tc, ltc.ID_lop_lt, ltc.STT_lop, ISNULL(ltc.ID_cb, 0) AS ID_cb, ltc.So_sv_min, ltc.So_sv_max, " &
        "ltc.Tu_tuan, ltc.Den_tuan, ltc.So_tiet_tuan, ltc.ID_dts, ltc.ID_lops, ltc.IsMonChung, ltc.isThuc_hanh, ISNULL(ltc.Ghi_chu, '') AS Ghi_chu"
    ''' <summary>
    ''' Display name of a credit class: the subject name, a hyphen, then the class number, e.g.
    ''' class 2 gives the subject name followed by "-2".
    ''' </summary>
    Private Const SQL_TEN_LOP_TC As String = "mh.Ten_mon + N'-' + CONVERT(NVARCHAR(10), ltc.STT_lop) AS Ten_lop_tc"
    ''' <summary>
    ''' Two selects share these joins and this filter, and both alias PLAN_LopTinChi_TC as ltc.
    ''' Commas are put round ID_lops so that only whole IDs match: "3,12,7" becomes ",3,12,7,",
    ''' which contains ",12," and also ",3," and ",7," at the ends, but not ",1,". The list must
    ''' hold no spaces.
    ''' </summary>
    Private Const SQL_LOP_HANH_CHINH As String = "JOIN PLAN_MonTinChi_TC mtc ON mtc.ID_mon_tc = ltc.ID_mon_tc " &
        "JOIN dmMonHoc mh ON mh.ID_mon = mtc.ID_mon WHERE mtc.Ky_dang_ky = @Ky_dang_ky AND ',' + ltc.ID_lops + ',' LIKE @ID_lop"

    Private Function LopHanhChinhParams(ID_lop As Integer, Ky_dang_ky As Integer) As SqlParameter()
        ' Builds the pattern for that LIKE: ID_lop 12 gives "%,12,%". @Ky_dang_ky limits the match
        ' to one term.
        Return {New SqlParameter("@Ky_dang_ky", Ky_dang_ky), New SqlParameter("@ID_lop", "%," & ID_lop & ",%")}
    End Function

    ''' <summary>
    ''' The credit classes of an administrative class in a term, with their subject's periods;
    ''' Thuc_hanh_text is the practice periods over all periods, e.g. "15/45".
    ''' </summary>
    Public Function SelectByLopHanhChinh(ID_lop As Integer, Ky_dang_ky As Integer) As DataTable
        ' Missing period counts are taken as 0, so a subject with 30 theory periods and no
        ' practice gives "0/30". Rows sort by subject name, then credit class ID.
        Return TELVILIOConnect.Connect.SelectTable("SELECT " & SQL_COLUMNS & ", " & SQL_TEN_LOP_TC & ", mtc.ID_mon, mh.Ky_hieu, mh.Ten_mon, mtc.So_tin_chi, " &
            "ISNULL(mtc.Ly_thuyet, 0) AS Ly_thuyet, ISNULL(mtc.Thuc_hanh, 0) AS Thuc_hanh, " &
            "CONVERT(NVARCHAR(10), ISNULL(mtc.Thuc_hanh, 0)) + '/' + CONVERT(NVARCHAR(10), ISNULL(mtc.Ly_thuyet, 0) + ISNULL(mtc.Thuc_hanh, 0)) AS Thuc_hanh_text " &
            "FROM PLAN_LopTinChi_TC ltc " & SQL_LOP_HANH_CHINH & " ORDER BY mh.Ten_mon, ltc.ID_lop_tc", LopHanhChinhParams(ID_lop, Ky_dang_ky))
    End Function

    Public Function SelectKeHoachThiByLopHanhChinh(ID_lop As Integer, Ky_dang_ky As Integer) As DataTable
        ' The query starts from the exam dates. A credit class with no date yields no row, and one
        ' with several dates yields one row per date, in date order.
        Return TELVILIOConnect.Connect.SelectTable("SELECT kht.ID, kht.ID_kh, kht.ID_lop_tc, kht.Ngay_thi, " & SQL_TEN_LOP_TC & ", mh.Ten_mon " &
            "FROM PLAN_LopTinChi_KeHoachThi kht JOIN PLAN_LopTinChi_TC ltc ON ltc.ID_lop_tc = kht.ID_lop_tc " & SQL_LOP_HANH_CHINH & " ORDER BY kht.Ngay_thi", LopHanhChinhParams(ID_lop, Ky_dang_ky))
    End Function

    ''' <summary>
    ''' Returns every credit class of the term, with no administrative-class filter and no subject
    ''' join. Only SQL_COLUMNS come back, in ID order.
    ''' </summary>
    Public Function SelectAllByKyDangKy(Ky_dang_ky As Integer) As List(Of Objects.PLAN_LopTinChi_TC)
        Dim Params(0) As SqlParameter
        Params(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)
        Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable("SELECT " & SQL_COLUMNS & " FROM PLAN_LopTinChi_TC ltc " &
            "JOIN PLAN_MonTinChi_TC mtc ON mtc.ID_mon_tc = ltc.ID_mon_tc WHERE mtc.Ky_dang_ky = @Ky_dang_ky ORDER BY ltc.ID_lop_tc", Params)
        Dim list As New List(Of Objects.PLAN_LopTinChi_TC)
        For Each dr As DataRow In dt.Rows
            list.Add(New Objects.PLAN_LopTinChi_TC With {.ID_lop_tc = dr("ID_lop_tc"), .ID_mon_tc = dr("ID_mon_tc"), .ID_lop_lt = dr("ID_lop_lt"),
                     .STT_lop = dr("STT_lop"), .ID_cb = dr("ID_cb"), .So_sv_min = dr("So_sv_min"), .So_sv_max = dr("So_sv_max"), .Tu_tuan = dr("Tu_tuan"),
                     .Den_tuan = dr("Den_tuan"), .So_tiet_tuan = dr("So_tiet_tuan"), .ID_dts = dr("ID_dts"), .ID_lops = dr("ID_lops"),
                     .IsMonChung = dr("IsMonChung"), .isThuc_hanh = dr("isThuc_hanh"), .Ghi_chu = dr("Ghi_chu")})
        Next
        Return list
    End Function

    ''' <summary>Returns the new ID_lop_tc; an ID_cb of 0 stores no lecturer.</summary>
    Public Function Insert(obj As Objects.PLAN_LopTinChi_TC) As Integer
        ' An ID_cb of 0 becomes DBNull, so the column is stored as NULL; CObj gives both branches
        ' of If the type Object. Other fields are stored as given, so a Ghi_chu of "" is stored as
        ' "".
        Dim Params() As SqlParameter = {New SqlParameter("@ID_mon_tc", obj.ID_mon_tc), New SqlParameter("@ID_lop_lt", obj.ID_lop_lt),
            New SqlParameter("@STT_lop", obj.STT_lop), New SqlParameter("@ID_cb", If(obj.ID_cb = 0, DBNull.Value, CObj(obj.ID_cb))),
            New SqlParameter("@So_sv_min", obj.So_sv_min), New SqlParameter("@So_sv_max", obj.So_sv_max), New SqlParameter("@Tu_tuan", obj.Tu_tuan),
            New SqlParameter("@Den_tuan", obj.Den_tuan), New SqlParameter("@So_tiet_tuan", obj.So_tiet_tuan), New SqlParameter("@ID_dts", obj.ID_dts),
            New SqlParameter("@ID_lops", obj.ID_lops), New SqlParameter("@IsMonChung", obj.IsMonChung), New SqlParameter("@isThuc_hanh", obj.isThuc_hanh),
            New SqlParameter("@Ghi_chu", obj.Ghi_chu)}
        ' SCOPE_IDENTITY runs in the same batch and returns this insert's identity as a decimal,
        ' which CInt turns into the new ID. The query cache is emptied first.
        Return CInt(TELVILIOConnect.Connect.ExecuteScalar("INSERT INTO PLAN_LopTinChi_TC(ID_mon_tc, ID_lop_lt, STT_lop, ID_cb, So_sv_min, So_sv_max, Tu_tuan, Den_tuan, " &
            "So_tiet_tuan, ID_dts, ID_lops, IsMonChung, isThuc_hanh, Ghi_chu) VALUES (@ID_mon_tc, @ID_lop_lt, @STT_lop, @ID_cb, @So_sv_min, @So_sv_max, @Tu_tuan, " &
            "@Den_tuan, @So_tiet_tuan, @ID_dts, @ID_lops, @IsMonChung, @isThuc_hanh, @Ghi_chu); SELECT SCOPE_IDENTITY()", Params))
    End Function

    ''' <summary>The exam dates of an exam plan.</summary>
    Public Function SelectKeHoachThi(ID_kh As Integer) As List(Of Objects.LopTinChi_KeHoachThi)
        Dim Params(0) As SqlParameter
        Params(0) = New SqlParameter("@ID_kh", ID_kh)
        ' Returns the dates of one exam plan, earliest first.
        Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable("SELECT ID, ID_kh, ID_lop_tc, Ngay_thi FROM PLAN_LopTinChi_KeHoachThi WHERE ID_kh = @ID_kh ORDER BY Ngay_thi", Params)
        Dim list As New List(Of Objects.LopTinChi_KeHoachThi)
        For Each dr As DataRow In dt.Rows
            list.Add(New Objects.LopTinChi_KeHoachThi With {.ID = dr("ID"), .ID_kh = dr("ID_kh"), .ID_lop_tc = dr("ID_lop_tc"), .Ngay_thi = dr("Ngay_thi")})
        Next
        Return list
    End Function
End Class
