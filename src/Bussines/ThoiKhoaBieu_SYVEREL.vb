' Builds the scheduling state for one Ky_dang_ky. Each constructor reads the period table, takes
' the first and last Tiet, and, when the table has a Ca column, also takes the last Tiet of Ca 0
' and of Ca 1. Every constructor except the first two then creates the LopTinChi, SuKien, PhongHoc
' and GiaoVien helpers for a single week, a week range or a year and week range. It takes the
' event list from the SuKien helper and calls FillDataLopToSuKien. When iskhoiTaoLich is True,
' KhoiTaoLich loads further lookup tables into private fields for the rest of the partial class.
' The year-range constructor also reads three settings and loads the matching restriction data,
' which the properties expose.
Imports TELVILIO.DatabaseManagerSQL
Imports System.Linq
Imports System.Collections.Generic
Imports C1.Win.C1Report
Imports Newtonsoft.Json

Namespace Bussines
    Partial Public Class ThoiKhoaBieu_SYVEREL

#Region "Field"
        ''' <summary>
        ''' Each constructor fills this from getDmGioHoc, and every period bound below is derived
        ''' from it; only the nine-argument constructor passes an ID_he other than 0.
        ''' </summary>
        Private mdtGioHoc As DataTable
        ''' <summary>
        ''' Thu_bat_dau, Thu_ket_thuc and the So_tiet values keep these defaults; no constructor
        ''' here changes them.
        ''' </summary>
        Private Thu_bat_dau As Integer = 0
        Private Thu_ket_thuc As Integer = 6
        ''' <summary>
        ''' The defaults 0 and 12 never survive construction: every constructor overwrites both with
        ''' the getMinFilter and getMaxFilter results for the Tiet column, even when the table has
        ''' no rows.
        ''' </summary>
        Private Tiet_bat_dau As Integer = 0
        Private Tiet_ket_thuc As Integer = 12
        ''' <summary>
        ''' Stays 4 unless mdtGioHoc has rows and a Ca column; the constructors then replace it with
        ''' the getMaxFilter result over the rows where Ca = 0.
        ''' </summary>
        Private Tiet_ket_thuc_sang As Integer = 4
        ''' <summary>
        ''' Tiet_bat_dau_chieu and Tiet_bat_dau_toi are not derived from mdtGioHoc, so a different
        ''' period table leaves them at 5 and 10.
        ''' </summary>
        Private Tiet_bat_dau_chieu As Integer = 5
        Private Tiet_bat_dau_toi As Integer = 10
        ''' <summary>
        ''' Same rule as Tiet_ket_thuc_sang, but over the rows where Ca = 1, with a fallback of 9.
        ''' </summary>
        Private Tiet_ket_thuc_chieu As Integer = 9
        Private mHoc_ky As Integer
        Private mNam_hoc As String
        ''' <summary>
        ''' Set by every constructor except the parameterless one, which leaves it 0.
        ''' </summary>
        Private mKy_dang_ky As Integer
        Private So_tiet_tren_buoi As Integer = 6
        Private So_tiet_tren_ngay As Integer = 15
        'Khai báo biến thực thể
        Private mLopTinChiSYVEREL As LopTinChi_SYVEREL
        ''' <summary>
        ''' The parameterless and Ky_dang_ky-only constructors create none of these four helpers, so
        ''' they stay Nothing on those objects.
        ''' </summary>
        Private mSuKienTinChiSYVEREL As SuKien_TinChi_SYVEREL
        Private mbllGiaoVien As GiaoVien_Bussines
        Private mbllPhongHoc As PhongHoc_Bussines
        'Đăng ký lớp tìm chỉ nhiều học phần, bản ghi
        Dim mlistKhoaHoc As List(Of Integer)
        Dim mlistID_chuong_trinh As List(Of Integer)
        Dim mlistID_chuyen_nganh As List(Of Integer)
        'Thời khóa biểu
        Dim _khTuan As KeHoachTuan_BLL

        Private mdtCheckGiaoVien As System.Data.DataTable
        Private mdtCheckPhongHoc As System.Data.DataTable
        ''' <summary>
        ''' Filled by KhoiTaoLich from LoadSoLuongTheoThu; stays Nothing when the constructor skips
        ''' KhoiTaoLich.
        ''' </summary>
        Private mdtCheckSoluong As System.Data.DataTable

        Private mdtCheckSoluongDaoTao As System.Data.DataTable
        Private mdtCheckPhongHocThucHanh As System.Data.DataTable
        ''' <summary>
        ''' Reloaded on every KhoiTaoLichPhongHoc call, unlike mdtLichMuonPhong.
        ''' </summary>
        Private mdtCheckPhongHoc_DaoTao As System.Data.DataTable
        ''' <summary>
        ''' Filled by KhoiTaoLich from LoadKhoaHoc_CaHoc.
        ''' </summary>
        Private mdtCheckKhoaHoc_CaHoc As System.Data.DataTable

        ''' <summary>
        ''' Taken from mSuKienTinChiSYVEREL during construction; FillDataLopToSuKien runs against
        ''' this list.
        ''' </summary>
        Private mlistSuKien As List(Of Su_kienModel)
        ''' <summary>
        ''' The two year-range constructors load this eagerly, while the others load it in
        ''' KhoiTaoLichGiaoVien, which fetches only while it is Nothing.
        ''' </summary>
        Private mdtLichThi As System.Data.DataTable
        ''' <summary>
        ''' Only the constructor with Tuan_hien_tai and year bounds loads this eagerly; the
        ''' nine-argument constructor never calls KhoiTaoLich, so it stays Nothing there.
        ''' </summary>
        Private mdtLichMuonPhong As System.Data.DataTable

        ''' <summary>
        ''' Keeps -1 in the parameterless, Ky_dang_ky-only and nine-argument constructors; the range
        ''' constructors set it from Tuan_hien_tai, whose default is 0.
        ''' </summary>
        Dim mTuan_thu As Integer = -1

        Public mListAddedLopTinChi As List(Of LopTinChiModel)

        ''' <summary>
        ''' Keyed by the string form of ID_cb, with one ThamSoPhamVi per ML_ThamSoGiaoVienBans row
        ''' for that ID; because it starts empty, lookups find nothing rather than hitting Nothing
        ''' when the setting is off.
        ''' </summary>
        Private mDictionGvBan As Dictionary(Of String, List(Of ThamSoPhamVi)) = New Dictionary(Of String, List(Of ThamSoPhamVi))
        ''' <summary>
        ''' Same shape as mDictionGvBan, but keyed by ID_phong from ML_ThamSoPhongBans.
        ''' </summary>
        Private mDictionPhongBan As Dictionary(Of String, List(Of ThamSoPhamVi)) = New Dictionary(Of String, List(Of ThamSoPhamVi))
        ''' <summary>
        ''' Holds every ML_ThamSoPhongHocMonHoc row as loaded, without grouping, and only when its
        ''' setting is on.
        ''' </summary>
        Private mdtRangBuocPhongHocMonHoc As DataTable
        ''' <summary>
        ''' All three stay False until LoadRangBuocThamSo reads the settings.
        ''' </summary>
        Private misChoPhepKiemTraTrungLichTheoPhamViBanGiaoVien As Boolean = False
        Private misChoPhepKiemTraTrungLichTheoPhamViBanPhong As Boolean = False
        Private misChoPhepKiemTraTheoPhamViPhongHocMonHoc As Boolean = False
#End Region

#Region "Property"
        ''' <summary>
        ''' Assigning a table here replaces what LoadRangBuocThamSo loaded.
        ''' </summary>
        Public Property dtRangBuocPhongHocMonHoc() As DataTable
            Get
                Return mdtRangBuocPhongHocMonHoc
            End Get
            Set(ByVal value As DataTable)
                mdtRangBuocPhongHocMonHoc = value
            End Set
        End Property

        ''' <summary>
        ''' Assigning a dictionary replaces the reference, dropping the entries loaded during
        ''' construction.
        ''' </summary>
        Public Property DictionPhongBan() As Dictionary(Of String, List(Of ThamSoPhamVi))
            Get
                Return mDictionPhongBan
            End Get
            Set(ByVal value As Dictionary(Of String, List(Of ThamSoPhamVi)))
                mDictionPhongBan = value
            End Set
        End Property

        ''' <summary>
        ''' Same as DictionPhongBan: a new dictionary discards the entries loaded from
        ''' ML_ThamSoGiaoVienBans.
        ''' </summary>
        Public Property DictionGvBan() As Dictionary(Of String, List(Of ThamSoPhamVi))
            Get
                Return mDictionGvBan
            End Get
            Set(ByVal value As Dictionary(Of String, List(Of ThamSoPhamVi)))
                mDictionGvBan = value
            End Set
        End Property


        ''' <summary>
        ''' Setting one of these three flags to True after construction loads no data; the
        ''' restriction data is read only inside LoadRangBuocThamSo.
        ''' </summary>
        Public Property ChoPhepKiemTraTheoPhamViPhongHocMonHoc As Boolean
            Get
                Return misChoPhepKiemTraTheoPhamViPhongHocMonHoc
            End Get
            Set(ByVal value As Boolean)
                misChoPhepKiemTraTheoPhamViPhongHocMonHoc = value
            End Set
        End Property

        Public Property ChoPhepKiemTraTrungLichTheoPhamViBanPhong As Boolean
            Get
                Return misChoPhepKiemTraTrungLichTheoPhamViBanPhong
            End Get
            Set(ByVal value As Boolean)
                misChoPhepKiemTraTrungLichTheoPhamViBanPhong = value
            End Set
        End Property

        Public Property ChoPhepKiemTraTrungLichTheoPhamViBanGiaoVien As Boolean
            Get
                Return misChoPhepKiemTraTrungLichTheoPhamViBanGiaoVien
            End Get
            Set(ByVal value As Boolean)
                misChoPhepKiemTraTrungLichTheoPhamViBanGiaoVien = value
            End Set
        End Property


        ''' <summary>
        ''' Replacing the table does not recompute Tiet_bat_dau, Tiet_ket_thuc or the Ca bounds,
        ''' which only the constructors derive.
        ''' </summary>
        Public Property dtGioHoc() As DataTable
            Get
                Return mdtGioHoc
            End Get
            Set(ByVal value As DataTable)
                mdtGioHoc = value
            End Set
        End Property
        ''' <summary>
        ''' FillDataLopToSuKien has already run against the list read at construction; a list
        ''' assigned here is not filled from the LopTinChi data.
        ''' </summary>
        Public Property listSuKien() As List(Of Su_kienModel)
            Get
                Return mlistSuKien
            End Get
            Set(ByVal value As List(Of Su_kienModel))
                mlistSuKien = value
            End Set
        End Property
        Public Property bllPhongHoc() As PhongHoc_Bussines
            Get
                Return mbllPhongHoc
            End Get
            Set(ByVal value As PhongHoc_Bussines)
                mbllPhongHoc = value
            End Set
        End Property
        Public Property bllGiaoVien() As GiaoVien_Bussines
            Get
                Return mbllGiaoVien
            End Get
            Set(ByVal value As GiaoVien_Bussines)
                mbllGiaoVien = value
            End Set
        End Property

        ''' <summary>
        ''' Replacing the helper after construction does not re-run FillDataLopToSuKien.
        ''' </summary>
        Public Property bllLopTinChi() As LopTinChi_SYVEREL
            Get
                Return mLopTinChiSYVEREL
            End Get
            Set(ByVal value As LopTinChi_SYVEREL)
                mLopTinChiSYVEREL = value
            End Set
        End Property

        ''' <summary>
        ''' Replacing the helper does not refresh listSuKien, mdtLichThi or mdtLichMuonPhong, which
        ''' were read from the earlier object.
        ''' </summary>
        Public Property bllSuKienTinChi() As SuKien_TinChi_SYVEREL
            Get
                Return mSuKienTinChiSYVEREL
            End Get
            Set(ByVal value As SuKien_TinChi_SYVEREL)
                mSuKienTinChiSYVEREL = value
            End Set
        End Property

#End Region

#Region "Khởi tạo class"
        ''' <summary>
        ''' Calls getDmGioHoc with no arguments and only derives the period bounds; no helper object
        ''' is created.
        ''' </summary>
        Sub New()
            mdtGioHoc = getDmGioHoc()
            Tiet_bat_dau = getMinFilter(mdtGioHoc, "Tiet")
            Tiet_ket_thuc = getMaxFilter(mdtGioHoc, "Tiet")

            ' VB's And evaluates both operands. The Rows.Count check keeps the defaults 4 and 9
            ' for an empty table. Rows whose Ca is neither 0 nor 1 affect only Tiet_ket_thuc.
            If mdtGioHoc.Rows.Count > 0 And mdtGioHoc.Columns.Contains("Ca") Then
                ' Select returns a DataRow array; when no row has Ca = 0 the array is empty, and
                ' the bound becomes whatever getMaxFilter returns for it.
                Tiet_ket_thuc_sang = getMaxFilter(mdtGioHoc.Select("Ca = 0"), "Tiet")
                Tiet_ket_thuc_chieu = getMaxFilter(mdtGioHoc.Select("Ca = 1"), "Tiet")
            End If

        End Sub

        ''' <summary>
        ''' Sets the term and period bounds only; the helpers stay Nothing and mTuan_thu stays -1.
        ''' </summary>
        Sub New(ByVal Ky_dang_ky As Integer)
            mKy_dang_ky = Ky_dang_ky
            mdtGioHoc = getDmGioHoc(Ky_dang_ky, 0)
            Tiet_bat_dau = getMinFilter(mdtGioHoc, "Tiet")
            Tiet_ket_thuc = getMaxFilter(mdtGioHoc, "Tiet")

            If mdtGioHoc.Rows.Count > 0 And mdtGioHoc.Columns.Contains("Ca") Then
                Tiet_ket_thuc_sang = getMaxFilter(mdtGioHoc.Select("Ca = 0"), "Tiet")
                Tiet_ket_thuc_chieu = getMaxFilter(mdtGioHoc.Select("Ca = 1"), "Tiet")
            End If

        End Sub

        ''' <summary>
        ''' The caller's dtSK goes to SuKien_TinChi_SYVEREL, and the single Tuan_thu is used as both
        ''' the first and the last week.
        ''' </summary>
        Sub New(ByVal dtSK As System.Data.DataTable, ByVal Ky_dang_ky As Integer, ByVal Tuan_thu As Integer, Optional iskhoiTaoLich As Boolean = True)
            mTuan_thu = Tuan_thu
            mKy_dang_ky = Ky_dang_ky
            'Thiết lập giá trị cho tiết bắt đầu và kết thúc của ngày
            mdtGioHoc = getDmGioHoc(Ky_dang_ky, 0)

            Tiet_bat_dau = getMinFilter(mdtGioHoc, "Tiet")
            Tiet_ket_thuc = getMaxFilter(mdtGioHoc, "Tiet")

            If mdtGioHoc.Rows.Count > 0 And mdtGioHoc.Columns.Contains("Ca") Then
                Tiet_ket_thuc_sang = getMaxFilter(mdtGioHoc.Select("Ca = 0"), "Tiet")
                Tiet_ket_thuc_chieu = getMaxFilter(mdtGioHoc.Select("Ca = 1"), "Tiet")
            End If

            ' Tuan_thu is passed twice, so the LopTinChi helper covers one week.
            mLopTinChiSYVEREL = New LopTinChi_SYVEREL(Ky_dang_ky, Tuan_thu, Tuan_thu)
            mbllPhongHoc = New PhongHoc_Bussines
            mSuKienTinChiSYVEREL = New SuKien_TinChi_SYVEREL(dtSK, Ky_dang_ky, Tuan_thu, Tuan_thu)
            mlistSuKien = mSuKienTinChiSYVEREL.GetListSuKien()

            mlistSuKien = mSuKienTinChiSYVEREL.GetListSuKien()
            ' This runs after both mLopTinChiSYVEREL and mlistSuKien are assigned.
            FillDataLopToSuKien()
            ' Here mbllGiaoVien is created after FillDataLopToSuKien; the range constructors
            ' create it before.
            mbllGiaoVien = New GiaoVien_Bussines(False)

            ' KhoiTaoLich comes last because it reads from mSuKienTinChiSYVEREL, which must exist
            ' by then.
            If iskhoiTaoLich Then
                'khởi tạo lịch
                KhoiTaoLich()
            End If
        End Sub

        ''' <summary>
        ''' Same sequence as the dtSK constructor, but the SuKien helper loads its own data for the
        ''' week.
        ''' </summary>
        Sub New(ByVal Ky_dang_ky As Integer, ByVal Tuan_thu As Integer, Optional iskhoiTaoLich As Boolean = True)
            mTuan_thu = Tuan_thu
            mKy_dang_ky = Ky_dang_ky
            'Thiết lập giá trị cho tiết bắt đầu và kết thúc của ngày
            mdtGioHoc = getDmGioHoc(Ky_dang_ky, 0)

            Tiet_bat_dau = getMinFilter(mdtGioHoc, "Tiet")
            Tiet_ket_thuc = getMaxFilter(mdtGioHoc, "Tiet")

            If mdtGioHoc.Rows.Count > 0 And mdtGioHoc.Columns.Contains("Ca") Then
                Tiet_ket_thuc_sang = getMaxFilter(mdtGioHoc.Select("Ca = 0"), "Tiet")
                Tiet_ket_thuc_chieu = getMaxFilter(mdtGioHoc.Select("Ca = 1"), "Tiet")
            End If

            mLopTinChiSYVEREL = New LopTinChi_SYVEREL(Ky_dang_ky, Tuan_thu, Tuan_thu)
            mbllPhongHoc = New PhongHoc_Bussines
            mSuKienTinChiSYVEREL = New SuKien_TinChi_SYVEREL(Ky_dang_ky, Tuan_thu, Tuan_thu)
            mlistSuKien = mSuKienTinChiSYVEREL.GetListSuKien()


            mlistSuKien = mSuKienTinChiSYVEREL.GetListSuKien()
            FillDataLopToSuKien()
            mbllGiaoVien = New GiaoVien_Bussines(False)

            If iskhoiTaoLich Then
                'khởi tạo lịch
                KhoiTaoLich()
            End If
        End Sub

        ''' <summary>
        ''' Covers weeks Tu_tuan to Den_tuan; mTuan_thu comes from Tuan_hien_tai, not from either
        ''' bound.
        ''' </summary>
        Sub New(ByVal Ky_dang_ky As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer, _
                Optional Tuan_hien_tai As Integer = 0, Optional iskhoiTaoLich As Boolean = True)
            mKy_dang_ky = Ky_dang_ky
            mTuan_thu = Tuan_hien_tai
            'Thiết lập giá trị cho tiết bắt đầu và kết thúc của ngày
            mdtGioHoc = getDmGioHoc(Ky_dang_ky, 0)

            Tiet_bat_dau = getMinFilter(mdtGioHoc, "Tiet")
            Tiet_ket_thuc = getMaxFilter(mdtGioHoc, "Tiet")

            If mdtGioHoc.Rows.Count > 0 And mdtGioHoc.Columns.Contains("Ca") Then
                Tiet_ket_thuc_sang = getMaxFilter(mdtGioHoc.Select("Ca = 0"), "Tiet")
                Tiet_ket_thuc_chieu = getMaxFilter(mdtGioHoc.Select("Ca = 1"), "Tiet")
            End If

            mbllPhongHoc = New PhongHoc_Bussines
            mbllGiaoVien = New GiaoVien_Bussines(False)
            mLopTinChiSYVEREL = New LopTinChi_SYVEREL(Ky_dang_ky, Tu_tuan, Den_tuan)
            mSuKienTinChiSYVEREL = New SuKien_TinChi_SYVEREL(Ky_dang_ky, Tu_tuan, Den_tuan)
            mlistSuKien = mSuKienTinChiSYVEREL.GetListSuKien()


            mlistSuKien = mSuKienTinChiSYVEREL.GetListSuKien()
            FillDataLopToSuKien()

            If iskhoiTaoLich Then
                'khởi tạo lịch
                KhoiTaoLich()
            End If
        End Sub

        ''' <summary>
        ''' This is the only constructor that loads the restriction settings (the others load room
        ''' bookings only through KhoiTaoLich). In every other constructor the three ChoPhep flags
        ''' stay False and dtRangBuocPhongHocMonHoc stays Nothing.
        ''' </summary>
        Sub New(ByVal Ky_dang_ky As Integer, ByVal Tu_nam As Integer, ByVal Den_nam As Integer, _
                ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer, _
                Optional Tuan_hien_tai As Integer = 0, Optional iskhoiTaoLich As Boolean = True)
            mKy_dang_ky = Ky_dang_ky
            mTuan_thu = Tuan_hien_tai
            'Thiết lập giá trị cho tiết bắt đầu và kết thúc của ngày
            mdtGioHoc = getDmGioHoc(Ky_dang_ky, 0)

            Tiet_bat_dau = getMinFilter(mdtGioHoc, "Tiet")
            Tiet_ket_thuc = getMaxFilter(mdtGioHoc, "Tiet")

            If mdtGioHoc.Rows.Count > 0 And mdtGioHoc.Columns.Contains("Ca") Then
                Tiet_ket_thuc_sang = getMaxFilter(mdtGioHoc.Select("Ca = 0"), "Tiet")
                Tiet_ket_thuc_chieu = getMaxFilter(mdtGioHoc.Select("Ca = 1"), "Tiet")
            End If

            mbllPhongHoc = New PhongHoc_Bussines
            mbllGiaoVien = New GiaoVien_Bussines(False)
            mLopTinChiSYVEREL = New LopTinChi_SYVEREL(Ky_dang_ky, Tu_nam, Den_nam, Tu_tuan, Den_tuan)
            mSuKienTinChiSYVEREL = New SuKien_TinChi_SYVEREL(Ky_dang_ky, Tu_nam, Den_nam, Tu_tuan, Den_tuan)
            ' _khTuan is created only here and in the nine-argument constructor.
            _khTuan = New KeHoachTuan_BLL(Tu_nam, Den_nam, Tu_tuan, Den_tuan)
            mlistSuKien = mSuKienTinChiSYVEREL.GetListSuKien()
            ' Loading both tables before KhoiTaoLich makes its IsNothing checks skip a second
            ' fetch.
            mdtLichThi = mSuKienTinChiSYVEREL.GetLichThi()
            mdtLichMuonPhong = mSuKienTinChiSYVEREL.GetLichMuonPhong()
            FillDataLopToSuKien()

            If iskhoiTaoLich Then
                'khởi tạo lịch
                KhoiTaoLich()
            End If

            ' Runs after KhoiTaoLich and whatever iskhoiTaoLich is.
            LoadRangBuocThamSo()
        End Sub

        ''' <summary>
        ''' The only constructor that passes ID_he to getDmGioHoc. It never calls KhoiTaoLich or
        ''' LoadRangBuocThamSo. The year and week bounds reach only _khTuan.
        ''' </summary>
        Sub New(ByVal Ky_dang_ky As Integer, ByVal Tu_nam As Integer, ByVal Den_nam As Integer, _
          ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer, _
            ByVal ID_he As Integer, ByVal ID_khoa As Integer, _
            ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer)
            mKy_dang_ky = Ky_dang_ky
            mdtGioHoc = getDmGioHoc(Ky_dang_ky, ID_he)
            Tiet_bat_dau = getMinFilter(mdtGioHoc, "Tiet")
            Tiet_ket_thuc = getMaxFilter(mdtGioHoc, "Tiet")

            If mdtGioHoc.Rows.Count > 0 And mdtGioHoc.Columns.Contains("Ca") Then
                Tiet_ket_thuc_sang = getMaxFilter(mdtGioHoc.Select("Ca = 0"), "Tiet")
                Tiet_ket_thuc_chieu = getMaxFilter(mdtGioHoc.Select("Ca = 1"), "Tiet")
            End If

            mbllPhongHoc = New PhongHoc_Bussines
            mbllGiaoVien = New GiaoVien_Bussines(False)
            ' Both date arguments are DateTime.MinValue; the other arguments filter by ID_he,
            ' ID_khoa, Khoa_hoc and ID_chuyen_nganh.
            mLopTinChiSYVEREL = New LopTinChi_SYVEREL(Ky_dang_ky, ID_he, ID_khoa, Khoa_hoc, ID_chuyen_nganh, DateTime.MinValue, DateTime.MinValue)
            ' Only Ky_dang_ky is passed, so the event list and mdtLichThi come from the whole
            ' term.
            mSuKienTinChiSYVEREL = New SuKien_TinChi_SYVEREL(Ky_dang_ky)
            _khTuan = New KeHoachTuan_BLL(Tu_nam, Den_nam, Tu_tuan, Den_tuan)
            mlistSuKien = mSuKienTinChiSYVEREL.GetListSuKien()
            mdtLichThi = mSuKienTinChiSYVEREL.GetLichThi()
            FillDataLopToSuKien()

        End Sub

        ''' <summary>
        ''' Reads three settings and, for each one switched on, loads its restriction data. An
        ''' exception thrown part-way reaches the constructor's caller.
        ''' </summary>
        Private Sub LoadRangBuocThamSo()
            Try

                ' Any value other than 1 gives False; for example, 0 or 2 leaves the check off and
                ' its data unloaded.
                ChoPhepKiemTraTrungLichTheoPhamViBanGiaoVien = IIf(Doc_tham_so("ChoPhepKiemTraTrungLichTheoPhamViBanGiaoVien") = 1, True, False)
                ChoPhepKiemTraTrungLichTheoPhamViBanPhong = IIf(Doc_tham_so("ChoPhepKiemTraTrungLichTheoPhamViBanPhong") = 1, True, False)
                ChoPhepKiemTraTheoPhamViPhongHocMonHoc = IIf(Doc_tham_so("ChoPhepKiemTraTheoPhamViPhongHocMonHoc") = 1, True, False)

                If ChoPhepKiemTraTrungLichTheoPhamViBanGiaoVien Then
                    ' Reads every row, using the connection layer's short cache expiry.
                    Dim dtRangBuocGiaoVienTamThoiNghi = TELVILIOConnect.Connect.SelectTable("SELECT * FROM dbo.ML_ThamSoGiaoVienBans", False, TELVILIOConnect.CacheConnect.CacheExpiryTime.Short)
                    ' ToTable with True keeps distinct ID_cb values; rows A, A, B give keys A and
                    ' B, with lists of two and one entries.
                    Dim dtGV = dtRangBuocGiaoVienTamThoiNghi.DefaultView.ToTable(True, "ID_cb")
                    For Each R As DataRow In dtGV.Rows
                        ' The ID is written into the filter as a quoted string literal.
                        Dim dtTheoGV = dtRangBuocGiaoVienTamThoiNghi.Select("ID_cb = '" & R("ID_cb") & "'")
                        Dim liTsPhamVi = New List(Of ThamSoPhamVi)
                        For Each drGv In dtTheoGV
                            Dim drPhamVi = New ThamSoPhamVi
                            drPhamVi.isGiai_doan = drGv("isGiai_doan")
                            drPhamVi.Tu_ngay = drGv("Tu_ngay")
                            drPhamVi.Den_ngay = drGv("Den_ngay")
                            ' When Json is empty or null, liPham_vi is not assigned. The row then
                            ' carries only isGiai_doan, Tu_ngay and Den_ngay.
                            If Not String.IsNullOrEmpty(drGv("Json").ToString) Then
                                Dim reLiPhamVi = New List(Of CapThuTiet)
                                reLiPhamVi = JsonConvert.DeserializeObject(Of List(Of CapThuTiet))(drGv("Json"))
                                drPhamVi.liPham_vi = reLiPhamVi
                            End If
                            liTsPhamVi.Add(drPhamVi)
                        Next

                        ' Each distinct ID is added once; the Object value is converted to the
                        ' dictionary's String key.
                        mDictionGvBan.Add(R("ID_cb"), liTsPhamVi)

                    Next

                End If

                If ChoPhepKiemTraTrungLichTheoPhamViBanPhong Then
                    ' Same grouping as the ML_ThamSoGiaoVienBans block, but by ID_phong.
                    Dim dtRangBuocPhongTamThoiNghi = TELVILIOConnect.Connect.SelectTable("SELECT * FROM dbo.ML_ThamSoPhongBans", False, TELVILIOConnect.CacheConnect.CacheExpiryTime.Short)
                    Dim dtPhong = dtRangBuocPhongTamThoiNghi.DefaultView.ToTable(True, "ID_phong")
                    For Each R As DataRow In dtPhong.Rows
                        Dim dtTheoPhong = dtRangBuocPhongTamThoiNghi.Select("ID_phong = '" & R("ID_phong") & "'")
                        Dim liTsPhamVi = New List(Of ThamSoPhamVi)
                        For Each drPhong In dtTheoPhong
                            Dim drPhamVi = New ThamSoPhamVi
                            drPhamVi.isGiai_doan = drPhong("isGiai_doan")
                            drPhamVi.Tu_ngay = drPhong("Tu_ngay")
                            drPhamVi.Den_ngay = drPhong("Den_ngay")
                            If Not String.IsNullOrEmpty(drPhong("Json").ToString) Then
                                Dim reLiPhamVi = New List(Of CapThuTiet)
                                reLiPhamVi = JsonConvert.DeserializeObject(Of List(Of CapThuTiet))(drPhong("Json"))
                                drPhamVi.liPham_vi = reLiPhamVi
                            End If
                            liTsPhamVi.Add(drPhamVi)
                        Next

                        ' Each room ID gets the list built from all its rows.
                        mDictionPhongBan.Add(R("ID_phong"), liTsPhamVi)

                    Next

                End If


                If ChoPhepKiemTraTheoPhamViPhongHocMonHoc Then
                    ' Kept as one table; callers filter it themselves.
                    mdtRangBuocPhongHocMonHoc = TELVILIOConnect.Connect.SelectTable("SELECT * FROM dbo.ML_ThamSoPhongHocMonHoc", False, TELVILIOConnect.CacheConnect.CacheExpiryTime.Short)
                End If

            Catch ex As Exception
                ' A bare Throw rethrows with the original stack trace intact.
                Throw
            End Try


        End Sub
#End Region
#Region "Khoi tao phan cung"
        ''' <summary>
        ''' Loads what the automatic placement reads: the load per weekday, the programmes' study
        ''' shifts, and through the two below the exams, the programmes' rooms and the room loans.
        ''' </summary>
        Sub KhoiTaoLich()
            ' The count and Ca tables reload on every call, while the exam and room-loan tables
            ' load only once.
            mdtCheckSoluong = LoadSoLuongTheoThu()
            mdtCheckKhoaHoc_CaHoc = LoadKhoaHoc_CaHoc()
            KhoiTaoLichGiaoVien()
            KhoiTaoLichPhongHoc()
        End Sub
        ''' <summary>
        ''' If mdtLichThi is Nothing, mSuKienTinChiSYVEREL must exist; the parameterless and
        ''' Ky_dang_ky-only constructors leave it Nothing, so calling this on them throws.
        ''' </summary>
        Sub KhoiTaoLichGiaoVien()
            If IsNothing(mdtLichThi) Then mdtLichThi = mSuKienTinChiSYVEREL.GetLichThi()
        End Sub

        ''' <summary>
        ''' Has the same precondition on mSuKienTinChiSYVEREL as KhoiTaoLichGiaoVien, and always
        ''' reloads mdtCheckPhongHoc_DaoTao first.
        ''' </summary>
        Sub KhoiTaoLichPhongHoc()
            mdtCheckPhongHoc_DaoTao = LoadPhongHoc_DaoTao()
            If IsNothing(mdtLichMuonPhong) Then mdtLichMuonPhong = mSuKienTinChiSYVEREL.GetLichMuonPhong()
        End Sub
#End Region

    End Class
End Namespace
