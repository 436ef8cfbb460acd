-- The database of the library, in T-SQL for SQL Server. Batches are separated by lines holding only GO.
-- Each part of the library has its section below; a table stands once, in the section that first needed it.

-- ==== catalogs: departments, subjects, faculties, teachers ====
CREATE TABLE dmKhoa (
    ID_khoa INT IDENTITY(1,1) PRIMARY KEY,
    Ten_khoa NVARCHAR(200) NOT NULL
)
GO
CREATE TABLE dmBomon (
    ID_bm INT IDENTITY(1,1) PRIMARY KEY,
    Bo_mon NVARCHAR(200) NOT NULL,
    ID_khoa INT NULL
)
GO
CREATE TABLE dmMonHoc (
    ID_mon INT IDENTITY(1,1) PRIMARY KEY,
    Ky_hieu NVARCHAR(20) NOT NULL,
    Ten_mon NVARCHAR(200) NOT NULL,
    Ten_viet_tat NVARCHAR(50) NULL,
    Ten_tieng_anh NVARCHAR(200) NULL,
    ID_bm INT NULL
)
GO
CREATE TABLE dmGiaoVien (
    ID_cb INT IDENTITY(1,1) PRIMARY KEY,
    Ma_cb NVARCHAR(20) NOT NULL,
    Ho_ten NVARCHAR(100) NOT NULL,
    ID_bm INT NULL
)
GO
CREATE TABLE dmGiaoVienMonDay (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_cb INT NOT NULL,
    ID_mon INT NOT NULL
)
GO

-- ==== system: user-action log, parameters ====
CREATE TABLE SYS_SuKienNguoiDung (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_phan_he INT NOT NULL,
    Chuc_nang INT NOT NULL,
    Su_kien INT NOT NULL,
    UserName NVARCHAR(50) NULL,
    Thoi_diem DATETIME NOT NULL,
    May_tram NVARCHAR(50) NULL,
    Noi_dung NVARCHAR(MAX) NULL
)
GO
CREATE TABLE SYS_ThamSoHeThong (
    Ten_tham_so NVARCHAR(100) NOT NULL PRIMARY KEY,
    Gia_tri FLOAT NULL,
    Active BIT NOT NULL DEFAULT 0
)
GO

-- ==== plans: week plans, study periods, period times, plan grids ====
CREATE TABLE PLAN_KeHoachNam (
    ID_kh INT IDENTITY(1,1) PRIMARY KEY,
    Nam_hoc NVARCHAR(20) NOT NULL
)
GO
CREATE TABLE PLAN_KeHoachTuan (
    ID_kh_tuan INT IDENTITY(1,1) PRIMARY KEY,
    ID_kh INT NOT NULL,
    Hoc_ky INT NOT NULL,
    Tuan_thu INT NOT NULL,
    Nam INT NOT NULL,
    Tu_ngay DATETIME NOT NULL,
    Den_ngay DATETIME NOT NULL
)
GO
CREATE TABLE PLAN_HocKyDangKy_TC (
    Ky_dang_ky INT IDENTITY(1,1) PRIMARY KEY,
    Hoc_ky INT NOT NULL,
    Nam_hoc NVARCHAR(20) NOT NULL
)
GO
CREATE TABLE PLAN_NhipHoc (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_lop INT NOT NULL,
    Ky_dang_ky INT NOT NULL,
    Tu_tuan INT NOT NULL,
    Den_tuan INT NOT NULL
)
GO
CREATE TABLE dmCaHoc (
    Ca INT PRIMARY KEY
)
GO
CREATE TABLE dmGioHoc (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Tiet INT NOT NULL,
    Gio_bat_dau NVARCHAR(10) NULL,
    Gio_ket_thuc NVARCHAR(10) NULL,
    Gio_bat_dau_code INT NULL,
    Gio_ket_thuc_code INT NULL,
    Ca INT NOT NULL,
    TimeStart NVARCHAR(10) NULL,
    TimeEnd NVARCHAR(10) NULL,
    TimeStartPractice NVARCHAR(10) NULL,
    TimeEndPractice NVARCHAR(10) NULL
)
GO
CREATE TABLE dmGioHocRangBuoc (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Tiet INT NOT NULL,
    ID_he INT NOT NULL,
    Hoc_ky INT NOT NULL,
    Nam_hoc NVARCHAR(20) NOT NULL,
    Gio_bat_dau NVARCHAR(10) NULL,
    Gio_ket_thuc NVARCHAR(10) NULL,
    Gio_bat_dau_code INT NULL,
    Gio_ket_thuc_code INT NULL,
    Ca INT NULL,
    TimeStart NVARCHAR(10) NULL,
    TimeEnd NVARCHAR(10) NULL,
    TimeStartPractice NVARCHAR(10) NULL,
    TimeEndPractice NVARCHAR(10) NULL
)
GO
CREATE TABLE STU_Lop (
    ID_lop INT IDENTITY(1,1) PRIMARY KEY,
    Ten_lop NVARCHAR(100) NOT NULL,
    ID_dt INT NULL,
    ID_he INT NULL,
    ID_khoa INT NULL,
    Khoa_hoc INT NULL,
    ID_chuyen_nganh INT NULL,
    ID_co_so_dt INT NULL,
    Ra_truong BIT NOT NULL
)
GO
CREATE TABLE dmChuyenNganh (
    ID_chuyen_nganh INT IDENTITY(1,1) PRIMARY KEY,
    Chuyen_nganh NVARCHAR(200) NOT NULL
)
GO
CREATE TABLE PLAN_KeHoachMonChuyenNganh (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_dt INT NOT NULL,
    ID_chuyen_nganh INT NOT NULL,
    Khoa_hoc INT NOT NULL,
    ID_mon INT NOT NULL,
    Hoc_ky INT NOT NULL,
    Nam_hoc NVARCHAR(20) NOT NULL,
    So_hoc_trinh INT NOT NULL,
    Tong_tiet INT NOT NULL,
    Ly_thuyet INT NOT NULL,
    Thuc_hanh INT NOT NULL
)
GO
CREATE TABLE PLAN_KeHoachMonChuyenNganh_ChiTiet (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    PLAN_KeHoachMonChuyenNganh_ID INT NOT NULL,
    ID_kh_tuan INT NOT NULL,
    So_tiet_ly_thuyet INT NOT NULL,
    So_tiet_thuc_hanh INT NOT NULL
)
GO
CREATE TABLE PLAN_KeHoachMon (
    ID_kh_mon INT IDENTITY(1,1) PRIMARY KEY,
    ID_lop INT NOT NULL,
    ID_mon INT NOT NULL,
    Hoc_ky INT NOT NULL,
    Nam_hoc NVARCHAR(20) NOT NULL,
    Ly_thuyet INT NOT NULL,
    Thuc_hanh INT NOT NULL,
    ID_lop_ghep INT NULL
)
GO
CREATE TABLE PLAN_KehoachMonChiTiet (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_kh_mon INT NOT NULL,
    ID_kh_tuan INT NOT NULL,
    So_tiet_ly_thuyet INT NOT NULL,
    So_tiet_thuc_hanh INT NOT NULL
)
GO
CREATE TABLE PLAN_LopTinChi_KeHoachThi (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_kh INT NOT NULL,
    ID_lop_tc INT NOT NULL,
    Ngay_thi DATETIME NOT NULL
)
GO
CREATE TABLE SYS_ReportView (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ReportName NVARCHAR(200) NOT NULL,
    ReportNote NVARCHAR(MAX) NOT NULL
)
GO

-- ==== credit classes and teaching sessions ====
CREATE TABLE PLAN_MonTinChi_TC (
    ID_mon_tc INT IDENTITY(1,1) PRIMARY KEY,
    Ky_dang_ky INT NOT NULL,
    Ky_hieu_lop_tc NVARCHAR(50) NULL,
    ID_mon INT NOT NULL,
    So_tin_chi FLOAT NOT NULL DEFAULT 0,
    He_so FLOAT NULL,
    So_tien FLOAT NULL,
    Ly_thuyet INT NULL,
    Thuc_hanh INT NULL,
    Bai_tap INT NULL,
    Bai_tap_lon INT NULL,
    Locked BIT NOT NULL DEFAULT 0,
    Elearning BIT NOT NULL DEFAULT 0,
    Ngay_dang_ky DATETIME NULL,
    Ghi_chu NVARCHAR(500) NULL,
    ID_co_so_dao_tao INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE PLAN_LopTinChi_TC (
    ID_lop_tc INT IDENTITY(1,1) PRIMARY KEY,
    ID_mon_tc INT NOT NULL,
    ID_lop_lt INT NOT NULL DEFAULT 0,
    STT_lop INT NOT NULL DEFAULT 1,
    ID_cb INT NULL,
    So_sv_min INT NOT NULL DEFAULT 0,
    So_sv_max INT NOT NULL DEFAULT 0,
    Tu_tuan INT NOT NULL,
    Den_tuan INT NOT NULL,
    Tu_nam INT NULL,
    Den_nam INT NULL,
    So_tiet_tuan INT NOT NULL DEFAULT 0,
    ID_dts NVARCHAR(500) NOT NULL DEFAULT '',
    ID_lops NVARCHAR(500) NOT NULL DEFAULT '',
    Nhom_chuyen_nganh NVARCHAR(100) NOT NULL DEFAULT '',
    IsMonChung BIT NOT NULL DEFAULT 0,
    Nhom_tu_chon INT NOT NULL DEFAULT 0,
    Ca_hoc INT NULL,
    isThuc_hanh BIT NOT NULL DEFAULT 0,
    Ghi_chu NVARCHAR(500) NULL,
    Hoc_ky_vao_diem INT NULL,
    Nam_hoc_vao_diem NVARCHAR(20) NULL,
    isHien_thi_tren_cong BIT NOT NULL DEFAULT 0,
    isLockDiemThi BIT NOT NULL DEFAULT 0
)
GO
CREATE TABLE PLAN_SuKienTinChi_TC (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_lop_tc INT NOT NULL,
    Thu INT NOT NULL DEFAULT -1,
    Tiet INT NOT NULL DEFAULT -1,
    ID_phong INT NOT NULL DEFAULT 0,
    So_tiet INT NOT NULL DEFAULT 0,
    Da_xep_lich BIT NOT NULL DEFAULT 0,
    ID_cb INT NULL,
    ID_cb_khau_bai INT NULL,
    Loai_tiet INT NOT NULL DEFAULT 0,
    Tu_tuan INT NOT NULL DEFAULT 0,
    Den_tuan INT NOT NULL DEFAULT 0,
    Tu_nam INT NULL,
    Den_nam INT NULL,
    Tu_ngay DATETIME NULL,
    Den_ngay DATETIME NULL,
    Ghi_chu NVARCHAR(500) NULL,
    ID_loai_doi_tuong INT NOT NULL DEFAULT 0,
    ID_kh INT NULL,
    Nam_hoc NVARCHAR(20) NULL,
    Locked BIT NOT NULL DEFAULT 0,
    CreateUserName NVARCHAR(50) NULL,
    ModifyUserName NVARCHAR(50) NULL
)
GO
CREATE TABLE PLAN_LichThi_TC (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Ky_dang_ky INT NOT NULL,
    ID_lop_tc INT NOT NULL DEFAULT 0,
    ID_phong INT NOT NULL,
    Ngay_thi DATETIME NOT NULL,
    Thu INT NOT NULL,
    Tu_tiet INT NOT NULL,
    Den_tiet INT NOT NULL,
    ID_cb_coi_thi1 INT NULL,
    ID_cb_coi_thi2 INT NULL
)
GO
CREATE TABLE PLAN_MuonPhong (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Ky_dang_ky INT NOT NULL,
    ID_phong INT NOT NULL,
    Thu INT NOT NULL,
    Ngay_muon DATETIME NOT NULL,
    Ngay_tra DATETIME NOT NULL,
    Tiet_bat_dau INT NOT NULL,
    Tiet_ket_thuc INT NOT NULL,
    Noi_dung NVARCHAR(500) NULL
)
GO
CREATE PROCEDURE PLAN_KeHoachTuan_LoadTuanTrongDot_ByKyDangKy
    @Ky_dang_ky INT
AS
BEGIN
    SELECT a.Tuan_thu, a.Nam, a.Nam AS Tu_nam, a.Nam AS Den_nam, a.Tu_ngay, a.Den_ngay,
        (SELECT COUNT(*) FROM PLAN_KeHoachTuan b WHERE b.ID_kh = a.ID_kh AND b.Hoc_ky = a.Hoc_ky AND b.Tu_ngay <= a.Tu_ngay) AS Tuan_thu_trong_dot
    FROM PLAN_KeHoachTuan a
    JOIN PLAN_KeHoachNam n ON n.ID_kh = a.ID_kh
    JOIN PLAN_HocKyDangKy_TC k ON k.Nam_hoc = n.Nam_hoc AND k.Hoc_ky = a.Hoc_ky
    WHERE k.Ky_dang_ky = @Ky_dang_ky
    ORDER BY a.Tu_ngay
END
GO
CREATE PROCEDURE PLAN_KeHoachTuan_LoadTuanTrongDot_ByKyDangKy_PCQ
    @Ky_dang_ky INT
AS
BEGIN
    SELECT a.Tuan_thu, a.Nam, a.Nam AS Tu_nam, a.Nam AS Den_nam, a.Tu_ngay, a.Den_ngay,
        (SELECT COUNT(*) FROM PLAN_KeHoachTuan b WHERE b.ID_kh = a.ID_kh AND b.Hoc_ky = a.Hoc_ky AND b.Tu_ngay <= a.Tu_ngay) AS Tuan_thu_trong_dot
    FROM PLAN_KeHoachTuan a
    JOIN PLAN_KeHoachNam n ON n.ID_kh = a.ID_kh
    JOIN PLAN_HocKyDangKy_TC k ON k.Nam_hoc = n.Nam_hoc AND k.Hoc_ky = a.Hoc_ky
    WHERE k.Ky_dang_ky = @Ky_dang_ky
    ORDER BY a.Nam, a.Tuan_thu
END
GO
CREATE PROCEDURE PLAN_SuKienTinChi_SYVEREL_INSERT
    @ID_lop_tc INT, @Thu INT, @Tiet INT, @ID_phong INT, @So_tiet INT, @Da_xep_lich BIT, @ID_cb NVARCHAR(20),
    @Loai_tiet INT, @Tu_tuan INT, @Den_tuan INT,
    @ID_loai_doi_tuong INT = 0, @CreateUserName NVARCHAR(50) = NULL, @Tu_ngay DATETIME = NULL, @Den_ngay DATETIME = NULL
AS
BEGIN
    INSERT INTO PLAN_SuKienTinChi_TC (ID_lop_tc, Thu, Tiet, ID_phong, So_tiet, Da_xep_lich, ID_cb, Loai_tiet, Tu_tuan, Den_tuan,
        Tu_ngay, Den_ngay, ID_loai_doi_tuong, CreateUserName)
    VALUES (@ID_lop_tc, @Thu, @Tiet, @ID_phong, @So_tiet, @Da_xep_lich, NULLIF(@ID_cb, ''), @Loai_tiet, @Tu_tuan, @Den_tuan,
        @Tu_ngay, @Den_ngay, @ID_loai_doi_tuong, @CreateUserName)
    SELECT SCOPE_IDENTITY() AS ID
END
GO
CREATE PROCEDURE PLAN_SuKienTinChi_INSERT_V2
    @ID_lop_tc INT, @Thu INT, @Tiet INT, @ID_phong INT, @So_tiet INT, @Da_xep_lich BIT, @ID_cb NVARCHAR(20),
    @Loai_tiet INT, @Tu_tuan INT, @Den_tuan INT, @Tu_ngay DATETIME, @Den_ngay DATETIME,
    @ID_loai_doi_tuong INT = 0, @CreateUserName NVARCHAR(50) = NULL
AS
BEGIN
    INSERT INTO PLAN_SuKienTinChi_TC (ID_lop_tc, Thu, Tiet, ID_phong, So_tiet, Da_xep_lich, ID_cb, Loai_tiet, Tu_tuan, Den_tuan,
        Tu_ngay, Den_ngay, ID_loai_doi_tuong, CreateUserName)
    VALUES (@ID_lop_tc, @Thu, @Tiet, @ID_phong, @So_tiet, @Da_xep_lich, NULLIF(@ID_cb, ''), @Loai_tiet, @Tu_tuan, @Den_tuan,
        @Tu_ngay, @Den_ngay, @ID_loai_doi_tuong, @CreateUserName)
    SELECT SCOPE_IDENTITY() AS ID
END
GO
CREATE PROCEDURE PLAN_SuKienTinChi_PCQ_INSERT
    @ID_lop_tc INT, @Thu INT, @Tiet INT, @ID_phong INT, @So_tiet INT, @Da_xep_lich BIT, @ID_cb NVARCHAR(20),
    @Loai_tiet INT, @Tu_tuan INT, @Den_tuan INT, @Tu_nam INT, @Den_nam INT, @Tu_ngay DATETIME = NULL, @Den_ngay DATETIME = NULL,
    @ID_loai_doi_tuong INT = 0, @CreateUserName NVARCHAR(50) = NULL
AS
BEGIN
    INSERT INTO PLAN_SuKienTinChi_TC (ID_lop_tc, Thu, Tiet, ID_phong, So_tiet, Da_xep_lich, ID_cb, Loai_tiet, Tu_tuan, Den_tuan,
        Tu_nam, Den_nam, Tu_ngay, Den_ngay, ID_loai_doi_tuong, CreateUserName)
    VALUES (@ID_lop_tc, @Thu, @Tiet, @ID_phong, @So_tiet, @Da_xep_lich, NULLIF(@ID_cb, ''), @Loai_tiet, @Tu_tuan, @Den_tuan,
        @Tu_nam, @Den_nam, @Tu_ngay, @Den_ngay, @ID_loai_doi_tuong, @CreateUserName)
    SELECT SCOPE_IDENTITY() AS ID
END
GO
CREATE PROCEDURE PLAN_SuKienTinChi_SYVEREL_INSERT_IMPORT_TKB
    @ID_lop_tc INT, @Thu INT, @Tiet INT, @ID_phong INT, @So_tiet INT, @Da_xep_lich BIT, @ID_cb NVARCHAR(20),
    @Loai_tiet INT, @Tu_tuan INT, @Den_tuan INT, @ID_kh INT
AS
BEGIN
    INSERT INTO PLAN_SuKienTinChi_TC (ID_lop_tc, Thu, Tiet, ID_phong, So_tiet, Da_xep_lich, ID_cb, Loai_tiet, Tu_tuan, Den_tuan, ID_kh)
    VALUES (@ID_lop_tc, @Thu, @Tiet, @ID_phong, @So_tiet, @Da_xep_lich, NULLIF(@ID_cb, ''), @Loai_tiet, @Tu_tuan, @Den_tuan, @ID_kh)
    SELECT SCOPE_IDENTITY() AS ID
END
GO
CREATE PROCEDURE PLAN_SuKienTinChi_SYVEREL_UPDATE
    @ID_lop_tc INT, @Thu INT, @Tiet INT, @ID_phong INT, @So_tiet INT, @Da_xep_lich BIT, @ID_cb NVARCHAR(20),
    @Loai_tiet INT, @Tu_tuan INT, @Den_tuan INT, @ID INT, @Nam_hoc NVARCHAR(20),
    @ID_loai_doi_tuong INT = 0, @ModifyUserName NVARCHAR(50) = NULL
AS
BEGIN
    UPDATE PLAN_SuKienTinChi_TC SET ID_lop_tc = @ID_lop_tc, Thu = @Thu, Tiet = @Tiet, ID_phong = @ID_phong, So_tiet = @So_tiet,
        Da_xep_lich = @Da_xep_lich, ID_cb = NULLIF(@ID_cb, ''), Loai_tiet = @Loai_tiet, Tu_tuan = @Tu_tuan, Den_tuan = @Den_tuan,
        Nam_hoc = @Nam_hoc, ID_loai_doi_tuong = @ID_loai_doi_tuong, ModifyUserName = @ModifyUserName
    WHERE ID = @ID
END
GO
CREATE PROCEDURE PLAN_SuKienTinChi_PCQ_UPDATE
    @ID_lop_tc INT, @Thu INT, @Tiet INT, @ID_phong INT, @So_tiet INT, @Da_xep_lich BIT, @ID_cb NVARCHAR(20),
    @Loai_tiet INT, @Tu_tuan INT, @Den_tuan INT, @ID INT, @Nam_hoc NVARCHAR(20), @Tu_nam INT, @Den_nam INT,
    @Tu_ngay DATETIME = NULL, @Den_ngay DATETIME = NULL, @Ghi_chu NVARCHAR(500) = NULL,
    @ID_loai_doi_tuong INT = 0, @ModifyUserName NVARCHAR(50) = NULL
AS
BEGIN
    UPDATE PLAN_SuKienTinChi_TC SET ID_lop_tc = @ID_lop_tc, Thu = @Thu, Tiet = @Tiet, ID_phong = @ID_phong, So_tiet = @So_tiet,
        Da_xep_lich = @Da_xep_lich, ID_cb = NULLIF(@ID_cb, ''), Loai_tiet = @Loai_tiet, Tu_tuan = @Tu_tuan, Den_tuan = @Den_tuan,
        Nam_hoc = @Nam_hoc, Tu_nam = @Tu_nam, Den_nam = @Den_nam, Tu_ngay = @Tu_ngay, Den_ngay = @Den_ngay, Ghi_chu = @Ghi_chu,
        ID_loai_doi_tuong = @ID_loai_doi_tuong, ModifyUserName = @ModifyUserName
    WHERE ID = @ID
END
GO
CREATE PROCEDURE PLAN_SuKienTinChi_SYVEREL_UPDATE_PHONGHOC
    @ID_phong INT, @ID INT, @ModifyUserName NVARCHAR(50) = NULL
AS
BEGIN
    UPDATE PLAN_SuKienTinChi_TC SET ID_phong = @ID_phong, ModifyUserName = @ModifyUserName WHERE ID = @ID
END
GO
CREATE PROCEDURE PLAN_SuKienTinChi_SYVEREL_UPDATE_GIAOVIEN
    @ID_cb NVARCHAR(20), @ID INT, @ModifyUserName NVARCHAR(50) = NULL
AS
BEGIN
    UPDATE PLAN_SuKienTinChi_TC SET ID_cb = NULLIF(@ID_cb, ''), ModifyUserName = @ModifyUserName WHERE ID = @ID
END
GO
CREATE PROCEDURE PLAN_Update_SuKienKhauBai
    @ID INT, @ID_cb NVARCHAR(20)
AS
BEGIN
    UPDATE PLAN_SuKienTinChi_TC SET ID_cb_khau_bai = NULLIF(@ID_cb, '') WHERE ID = @ID
END
GO
CREATE PROCEDURE PLAN_SuKienTinChi_SYVEREL_DELETE
    @ID INT, @ModifyUserName NVARCHAR(50) = NULL
AS
BEGIN
    DELETE FROM PLAN_SuKienTinChi_TC WHERE ID = @ID
END
GO
CREATE PROCEDURE PLAN_SuKienTinChi_XepTheoTuan_DELETE
    @ID_lop_tc INT, @Thu INT
AS
BEGIN
    DELETE FROM PLAN_SuKienTinChi_TC WHERE ID_lop_tc = @ID_lop_tc AND Thu = @Thu
END
GO

-- ==== event sets, merged classes, class timetables ====
CREATE TABLE PLAN_LopGhep (
    ID_lop_ghep INT IDENTITY(1,1) PRIMARY KEY,
    Hoc_ky INT NOT NULL,
    Nam_hoc NVARCHAR(20) NOT NULL,
    ID_mon INT NOT NULL,
    Ten_lop_ghep NVARCHAR(200) NOT NULL,
    So_tiet INT NOT NULL,
    ID_phong INT NOT NULL,
    ID_cb INT NOT NULL,
    Ca_hoc INT NOT NULL,
    So_sv INT NOT NULL,
    So_tiet_tuan INT NOT NULL,
    Tu_tuan INT NOT NULL,
    Den_tuan INT NOT NULL,
    So_lop_HocPhan INT NOT NULL
)
GO
CREATE TABLE PLAN_LopGhepChiTiet (
    ID_lop_ghep INT NOT NULL,
    ID_lop INT NOT NULL,
    ID_kh_mon INT NULL,
    PRIMARY KEY (ID_lop_ghep, ID_lop)
)
GO
CREATE TABLE PLAN_SuKienKhac (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Nam_hoc NVARCHAR(20) NOT NULL,
    Noi_dung NVARCHAR(500) NOT NULL,
    Tu_ngay DATETIME NOT NULL,
    Den_ngay DATETIME NOT NULL,
    Tu_tiet INT NOT NULL,
    Den_tiet INT NOT NULL
)
GO

-- ==== timetable: rooms, parameters, reports, make-up teaching ====
CREATE TABLE dmPhong (
    ID_phong INT IDENTITY(1,1) PRIMARY KEY,
    So_phong NVARCHAR(50) NOT NULL,
    Suc_chua INT NULL,
    ID_loai_phong INT NULL
)
GO
CREATE TABLE ML_ThamSoGiaoVienBans (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_cb INT NOT NULL,
    isGiai_doan BIT NOT NULL DEFAULT 0,
    Tu_ngay DATETIME NOT NULL,
    Den_ngay DATETIME NOT NULL,
    Json NVARCHAR(MAX) NOT NULL DEFAULT ''
)
GO
CREATE TABLE ML_ThamSoPhongBans (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_phong INT NOT NULL,
    isGiai_doan BIT NOT NULL DEFAULT 0,
    Tu_ngay DATETIME NOT NULL,
    Den_ngay DATETIME NOT NULL,
    Json NVARCHAR(MAX) NOT NULL DEFAULT ''
)
GO
CREATE TABLE ML_ThamSoPhongHocMonHoc (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_mon INT NOT NULL,
    ID_phong_hoc INT NOT NULL
)
GO
CREATE TABLE PLAN_PhamViDangKy_TC (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_mon_tc INT NOT NULL,
    ID_he INT NOT NULL DEFAULT 0,
    ID_khoa INT NOT NULL DEFAULT 0,
    Khoa_hoc INT NOT NULL DEFAULT 0,
    ID_nganh INT NOT NULL DEFAULT 0,
    ID_chuyen_nganh INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE PLAN_ChuongTrinhDaoTaoChiTiet (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_dt INT NOT NULL,
    ID_mon INT NOT NULL,
    So_hoc_trinh FLOAT NOT NULL DEFAULT 0,
    STT_mon INT NOT NULL DEFAULT 0, Ky_thu INT NOT NULL DEFAULT 0, He_so_diem FLOAT NOT NULL DEFAULT 1, Kien_thuc INT NOT NULL DEFAULT 0, Nhom_tu_chon INT NOT NULL DEFAULT 0, Tu_chon BIT NOT NULL DEFAULT 0, Khong_tinh_TBCHT BIT NOT NULL DEFAULT 0, Mon_chuan_dau_ra BIT NOT NULL DEFAULT 0, Mon_tot_nghiep BIT NOT NULL DEFAULT 0, Id_mon_td INT NOT NULL DEFAULT 0, So_mon_td INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE E_DangKyDayBu (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_lop_tc INT NOT NULL,
    ID_cb INT NOT NULL,
    Ngay_day_bu DATETIME NOT NULL,
    Tiet INT NOT NULL,
    So_tiet INT NOT NULL,
    ID_phong INT NOT NULL DEFAULT 0,
    Hoc_ky INT NOT NULL,
    Nam_hoc NVARCHAR(10) NOT NULL,
    Status INT NOT NULL DEFAULT 0,
    Trang_thai NVARCHAR(50) NULL,
    Nguoi_duyet NVARCHAR(50) NULL,
    Ly_do_khong_duyet NVARCHAR(500) NULL
)
GO
CREATE TABLE PLAN_PhongHoc_DaoTao (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_dt INT NOT NULL,
    ID_phong INT NOT NULL
)
GO
CREATE TABLE PLAN_KhoaHoc_CaHoc (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_dt INT NOT NULL,
    Ca_hoc INT NOT NULL
)
GO
CREATE FUNCTION dbo.SplitString (@String NVARCHAR(MAX), @Separator NVARCHAR(10))
RETURNS @Result TABLE (ID_ INT)
AS
BEGIN
    DECLARE @Pos INT
    SET @String = @String + @Separator
    WHILE CHARINDEX(@Separator, @String) > 0
    BEGIN
        SET @Pos = CHARINDEX(@Separator, @String)
        IF LTRIM(RTRIM(LEFT(@String, @Pos - 1))) <> ''
            INSERT INTO @Result (ID_) VALUES (CAST(LTRIM(RTRIM(LEFT(@String, @Pos - 1))) AS INT))
        SET @String = SUBSTRING(@String, @Pos + LEN(@Separator), LEN(@String))
    END
    RETURN
END
GO
-- The placed sessions of the timetable reports, with their day, periods, dates and room as text.
CREATE VIEW PLAN_ThoiKhoaBieu_View AS
SELECT sk.ID, sk.ID_lop_tc, ltc.ID_lop_lt, ltc.STT_lop, mh.Ten_mon + N'-' + CONVERT(NVARCHAR(10), ltc.STT_lop) AS Ten_lop_tc,
    mh.Ten_mon, mh.Ky_hieu, mh.ID_bm, bm.ID_khoa, mtc.Ky_dang_ky, sk.Tu_tuan, sk.Den_tuan,
    CONVERT(NVARCHAR(10), sk.Thu + 2) AS Thu,
    CONVERT(NVARCHAR(10), sk.Tiet + 1) + N'-' + CONVERT(NVARCHAR(10), sk.Tiet + sk.So_tiet) AS Tiet,
    N'Thứ ' + CONVERT(NVARCHAR(10), sk.Thu + 2) + N', tiết ' + CONVERT(NVARCHAR(10), sk.Tiet + 1) + N'-' + CONVERT(NVARCHAR(10), sk.Tiet + sk.So_tiet) AS Thoi_gian,
    ISNULL(p.So_phong, N'') AS So_phong, ISNULL(CONVERT(NVARCHAR(10), sk.Tu_ngay, 103), N'') AS Tu_ngay,
    ISNULL(CONVERT(NVARCHAR(10), sk.Den_ngay, 103), N'') AS Den_ngay, ISNULL(gv.Ho_ten, N'') AS Ho_ten
FROM PLAN_SuKienTinChi_TC sk JOIN PLAN_LopTinChi_TC ltc ON ltc.ID_lop_tc = sk.ID_lop_tc
JOIN PLAN_MonTinChi_TC mtc ON mtc.ID_mon_tc = ltc.ID_mon_tc JOIN dmMonHoc mh ON mh.ID_mon = mtc.ID_mon
LEFT JOIN dmBomon bm ON bm.ID_bm = mh.ID_bm LEFT JOIN dmPhong p ON p.ID_phong = sk.ID_phong
LEFT JOIN dmGiaoVien gv ON gv.ID_cb = sk.ID_cb
WHERE sk.Thu >= 0 AND sk.Tiet >= 0
GO
CREATE PROCEDURE PLAN_ThoiKhoaBieu_LoadByBoMon
    @ID_bm INT, @Ky_dang_ky INT
AS
BEGIN
    SELECT * FROM PLAN_ThoiKhoaBieu_View WHERE Ky_dang_ky = @Ky_dang_ky AND ID_bm = @ID_bm ORDER BY Ten_mon, ID_lop_tc, ID
END
GO
CREATE PROCEDURE PLAN_ThoiKhoaBieu_LoadByBoMon_All
    @Ky_dang_ky INT
AS
BEGIN
    SELECT * FROM PLAN_ThoiKhoaBieu_View WHERE Ky_dang_ky = @Ky_dang_ky ORDER BY Ten_mon, ID_lop_tc, ID
END
GO
CREATE PROCEDURE PLAN_ThoiKhoaBieu_LoadByTuanThu
    @Tuan_thu INT, @Ky_dang_ky INT
AS
BEGIN
    SELECT * FROM PLAN_ThoiKhoaBieu_View WHERE Ky_dang_ky = @Ky_dang_ky AND Tu_tuan <= @Tuan_thu AND Den_tuan >= @Tuan_thu ORDER BY Ten_mon, ID_lop_tc, ID
END
GO
CREATE PROCEDURE PLAN_ThoiKhoaBieu_LoadByKhoa
    @ID_khoa INT, @Ky_dang_ky INT
AS
BEGIN
    SELECT * FROM PLAN_ThoiKhoaBieu_View WHERE Ky_dang_ky = @Ky_dang_ky AND ID_khoa = @ID_khoa ORDER BY Ten_mon, ID_lop_tc, ID
END
GO
CREATE PROCEDURE PLAN_ThoiKhoaBieu_LoadToanTruong
    @Ky_dang_ky INT
AS
BEGIN
    SELECT * FROM PLAN_ThoiKhoaBieu_View WHERE Ky_dang_ky = @Ky_dang_ky ORDER BY Ten_mon, ID_lop_tc, ID
END
GO
CREATE PROCEDURE PLAN_ThoiKhoaBieu_LoadToanTruong_ChiTiet
    @Ky_dang_ky INT
AS
BEGIN
    SELECT * FROM PLAN_ThoiKhoaBieu_View WHERE Ky_dang_ky = @Ky_dang_ky ORDER BY Ten_mon, ID_lop_tc, ID
END
GO
CREATE PROCEDURE PLAN_ThoiKhoaBieu_LoadToanTruong_HocPhi
    @Hoc_ky INT, @Nam_hoc NVARCHAR(20)
AS
BEGIN
    SELECT * FROM PLAN_ThoiKhoaBieu_View WHERE Ky_dang_ky IN (SELECT Ky_dang_ky FROM PLAN_HocKyDangKy_TC WHERE Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc) ORDER BY Ten_mon, ID_lop_tc, ID
END
GO
CREATE PROCEDURE E_DangkyDayBu_Select_BySTATUS
    @Status INT,
    @Hoc_ky INT,
    @Nam_hoc NVARCHAR(10)
AS
BEGIN
    SELECT d.ID, d.ID_lop_tc, d.ID_cb, d.Ngay_day_bu, d.Tiet, d.So_tiet, d.ID_phong, d.Hoc_ky, d.Nam_hoc,
        d.Status, d.Trang_thai, d.Nguoi_duyet, d.Ly_do_khong_duyet
    FROM E_DangKyDayBu d
    WHERE d.Status = @Status AND d.Hoc_ky = @Hoc_ky AND d.Nam_hoc = @Nam_hoc
    ORDER BY d.Ngay_day_bu, d.Tiet
END
GO
CREATE PROCEDURE E_DangkyDayBu_Duyet_Update
    @Status INT,
    @Nguoi_duyet NVARCHAR(50),
    @Ly_do_khong_duyet NVARCHAR(500),
    @ID INT
AS
BEGIN
    UPDATE E_DangKyDayBu SET Status = @Status, Nguoi_duyet = @Nguoi_duyet, Ly_do_khong_duyet = @Ly_do_khong_duyet
    WHERE ID = @ID
END
GO

-- ==== grades ====
CREATE TABLE STU_HoSoSinhVien (
    ID_sv INT IDENTITY(1,1) PRIMARY KEY,
    Ma_sv NVARCHAR(20) NOT NULL,
    Ho_ten NVARCHAR(100) NOT NULL,
    Ngay_sinh DATETIME NULL,
    ID_lop INT NOT NULL DEFAULT 0,
    ID_dt INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE MARK_ThanhPhanMon (
    ID_thanh_phan INT IDENTITY(1,1) PRIMARY KEY,
    STT INT NOT NULL DEFAULT 0,
    Ky_hieu NVARCHAR(20) NOT NULL,
    Ten_thanh_phan NVARCHAR(100) NOT NULL,
    Ty_le INT NOT NULL DEFAULT 0,
    Chon_mac_dinh BIT NOT NULL DEFAULT 0,
    Chuyen_can BIT NOT NULL DEFAULT 0,
    Nhom INT NOT NULL DEFAULT 0,
    Ten_nhom NVARCHAR(100) NOT NULL DEFAULT '',
    Ty_le_nhom INT NOT NULL DEFAULT 0
)
GO
-- The components a class (ID_lop) or a credit class (ID_lop_tc, ID_mon_tc) uses for a subject, with its weights.
CREATE TABLE MARK_ThanhPhanMon_Lop (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_dv NVARCHAR(10) NOT NULL DEFAULT '',
    Hoc_ky INT NOT NULL,
    Nam_hoc NVARCHAR(10) NOT NULL,
    ID_lop INT NOT NULL DEFAULT 0,
    ID_mon INT NOT NULL DEFAULT 0,
    ID_lop_tc INT NOT NULL DEFAULT 0,
    ID_mon_tc INT NOT NULL DEFAULT 0,
    ID_dt INT NOT NULL DEFAULT 0,
    Ky_phu BIT NOT NULL DEFAULT 0,
    ID_thanh_phan INT NOT NULL,
    Ty_le INT NOT NULL,
    Nhom INT NOT NULL DEFAULT 0,
    Ty_le_nhom INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE MARK_ThanhPhanThi (
    ID_thanh_phan_thi INT IDENTITY(1,1) PRIMARY KEY,
    STT INT NOT NULL DEFAULT 0,
    Ky_hieu NVARCHAR(20) NOT NULL,
    Ten_thanh_phan NVARCHAR(100) NOT NULL,
    Ty_le INT NOT NULL DEFAULT 0,
    Chon_mac_dinh BIT NOT NULL DEFAULT 0,
    Chuyen_can BIT NOT NULL DEFAULT 0,
    Nhom INT NOT NULL DEFAULT 0,
    Ten_nhom NVARCHAR(100) NOT NULL DEFAULT '',
    Ty_le_nhom INT NOT NULL DEFAULT 0
)
GO
CREATE TABLE MARK_CongThucThanhPhanThi (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_cong_thuc INT NOT NULL,
    ID_thanh_phan_thi INT NOT NULL
)
GO
CREATE TABLE MARK_ThanhPhanThi_Lop (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_dv NVARCHAR(10) NOT NULL DEFAULT '',
    Hoc_ky INT NOT NULL,
    Nam_hoc NVARCHAR(10) NOT NULL,
    ID_lop INT NOT NULL DEFAULT 0,
    ID_mon INT NOT NULL DEFAULT 0,
    ID_lop_tc INT NOT NULL DEFAULT 0,
    ID_mon_tc INT NOT NULL DEFAULT 0,
    Ky_dang_ky INT NOT NULL DEFAULT 0,
    ID_thanh_phan_thi INT NOT NULL,
    Ty_le INT NOT NULL,
    Nhom INT NOT NULL DEFAULT 0,
    Ty_le_nhom INT NOT NULL DEFAULT 0
)
GO
-- A grade record: one student in one subject of a programme.
CREATE TABLE MARK_Diem (
    ID_diem INT IDENTITY(1,1) PRIMARY KEY,
    ID_dv NVARCHAR(10) NOT NULL DEFAULT '',
    ID_sv INT NOT NULL,
    ID_mon INT NOT NULL,
    ID_dt INT NOT NULL DEFAULT 0,
    Hoc_ky INT NOT NULL DEFAULT 0,
    Nam_hoc NVARCHAR(10) NOT NULL DEFAULT '',
    Tinh_tich_luy BIT NOT NULL DEFAULT 1,
    Duyet BIT NOT NULL DEFAULT 0
)
GO
CREATE TABLE MARK_DiemThanhPhan (
    ID_diem_tp INT IDENTITY(1,1) PRIMARY KEY,
    ID_diem INT NOT NULL,
    ID_thanh_phan INT NOT NULL,
    Ty_le INT NOT NULL DEFAULT 0,
    Nhom INT NOT NULL DEFAULT 0,
    Ty_le_nhom INT NOT NULL DEFAULT 0,
    Diem FLOAT NULL,
    Ly_do NVARCHAR(200) NULL,
    Locked INT NOT NULL DEFAULT 0,
    Hoc_ky INT NOT NULL DEFAULT 0,
    Nam_hoc NVARCHAR(10) NOT NULL DEFAULT '',
    Ky_phu BIT NOT NULL DEFAULT 0
)
GO
CREATE TABLE MARK_DiemThi (
    ID_diem_thi INT IDENTITY(1,1) PRIMARY KEY,
    ID_diem INT NOT NULL,
    Lan_thi INT NOT NULL,
    Hoc_ky INT NOT NULL,
    Nam_hoc NVARCHAR(10) NOT NULL,
    Ky_phu BIT NOT NULL DEFAULT 0,
    Diem_thi FLOAT NULL,
    TBCMH FLOAT NULL,
    Diem_chu NVARCHAR(5) NULL,
    Diem_so FLOAT NULL,
    Ghi_chu NVARCHAR(20) NULL,
    Locked INT NOT NULL DEFAULT 0,
    So_bao_danh NVARCHAR(20) NULL,
    So_phach NVARCHAR(20) NULL
)
GO
CREATE TABLE MARK_DiemQuyDoi (
    ID_xep_loai INT NOT NULL PRIMARY KEY,
    Xep_loai NVARCHAR(50) NOT NULL DEFAULT '',
    Diem_chu NVARCHAR(5) NOT NULL,
    Tu_diem FLOAT NOT NULL,
    Den_diem FLOAT NOT NULL,
    Tich_luy BIT NOT NULL DEFAULT 1,
    Diem_so FLOAT NOT NULL
)
GO
CREATE TABLE MARK_DiemKyHieu (
    Ky_hieu NVARCHAR(5) NOT NULL PRIMARY KEY,
    Ten_ky_hieu NVARCHAR(100) NULL
)
GO
-- Ranking tables: Loai names the scale (XepLoaiHocTap, XepLoaiHocTap_ThangDiem10, XepLoaiChungChi,
-- XepHangHocLuc, XepHangTotNghiep, XepHangTotNghiep_He10); XepHangNamDaoTao counts credits.
CREATE TABLE MARK_XepLoai (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    Loai NVARCHAR(50) NOT NULL,
    ID_xep_loai INT NOT NULL,
    Xep_loai NVARCHAR(50) NOT NULL,
    Tu_diem FLOAT NOT NULL,
    Den_diem FLOAT NOT NULL
)
GO
CREATE TABLE MARK_XepHangNamDaoTao (
    ID_xep_hang INT NOT NULL PRIMARY KEY,
    Tu_tin_chi FLOAT NOT NULL,
    Den_tin_chi FLOAT NOT NULL,
    Nam_thu INT NOT NULL
)
GO
CREATE TABLE MARK_TongHopDiemKy (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_sv INT NOT NULL,
    Hoc_ky INT NOT NULL,
    Nam_hoc NVARCHAR(10) NOT NULL,
    Ky_phu INT NOT NULL DEFAULT 0,
    ID_xep_loai INT NOT NULL DEFAULT 0,
    TBCHT_KY1 FLOAT NULL,
    TBCHT_KY_Max FLOAT NULL
)
GO
CREATE TABLE MARK_TongHopDiemNam (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_sv INT NOT NULL,
    Nam_hoc NVARCHAR(10) NOT NULL,
    ID_xep_loai INT NOT NULL DEFAULT 0,
    TBCHT_KY1 FLOAT NULL,
    TBCHT_KY_Max FLOAT NULL
)
GO
-- A student's registration in a credit class of a subject and term.
CREATE TABLE PLAN_SinhVienDangKy_TC (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_sv INT NOT NULL,
    ID_lop_tc INT NOT NULL DEFAULT 0,
    ID_mon INT NOT NULL,
    Hoc_ky INT NOT NULL,
    Nam_hoc NVARCHAR(10) NOT NULL,
    Ky_phu BIT NOT NULL DEFAULT 0
)
GO

-- ---- grades: mark sheets, component entry, saving exam results (issue 9) ----

-- ---- grades: class summaries, distributions, transcripts (issue 10) ----
-- A student's summary over the whole programme.
CREATE TABLE MARK_TongHopDiemToanKhoa (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_sv INT NOT NULL,
    ID_xep_loai INT NOT NULL DEFAULT 0,
    TBCHT_TL FLOAT NULL
)
GO

-- ---- grades: eligibility, re-exams, graduation, certificates, second majors, improvement exams (issue 11) ----
-- Fees a student still owes for a sitting of a subject (the student may not sit it).
CREATE TABLE MARK_NoHocPhi (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_sv INT NOT NULL,
    ID_mon INT NOT NULL,
    Hoc_ky INT NOT NULL,
    Nam_hoc NVARCHAR(10) NOT NULL,
    Lan_thi INT NOT NULL DEFAULT 1
)
GO
-- Discipline decisions; the higher Muc_xu_ly, the heavier.
CREATE TABLE STU_KyLuat (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_sv INT NOT NULL,
    Muc_xu_ly INT NOT NULL
)
GO
-- Subjects a student is exempted from without a grade record.
CREATE TABLE MARK_MienHoc (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_dv NVARCHAR(10) NOT NULL DEFAULT '',
    ID_sv INT NOT NULL,
    ID_mon INT NOT NULL
)
GO
-- The quota of an elective group of a programme: So_mon_dang_ky subjects, or So_tin_chi_tu_chon credits when 0.
CREATE TABLE PLAN_NhomTuChon (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_dt INT NOT NULL,
    Nhom_tu_chon INT NOT NULL,
    So_mon_dang_ky INT NOT NULL DEFAULT 0,
    So_tin_chi_tu_chon FLOAT NOT NULL DEFAULT 0
)
GO
-- The subjects of a certificate in a programme.
CREATE TABLE MARK_LoaiChungChi_MonHoc (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_chung_chi INT NOT NULL,
    ID_dt INT NOT NULL,
    ID_mon INT NOT NULL
)
GO
-- Exam rounds, and the registrations for grade-improvement exams in a round's term.
CREATE TABLE MARK_DotThi (
    ID_dot_thi INT IDENTITY(1,1) PRIMARY KEY,
    Hoc_ky INT NOT NULL,
    Nam_hoc NVARCHAR(10) NOT NULL
)
GO
CREATE TABLE MARK_DangKyCaiThienDiem (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_sv INT NOT NULL,
    Hoc_ky INT NOT NULL,
    Nam_hoc NVARCHAR(10) NOT NULL,
    ID_mon INT NOT NULL,
    Duyet BIT NOT NULL DEFAULT 0
)
GO
-- A student's sitting of a subject postponed to round Dot_thi.
CREATE TABLE MARK_HoanThi (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    ID_sv INT NOT NULL,
    ID_mon INT NOT NULL,
    Hoc_ky INT NOT NULL,
    Nam_hoc NVARCHAR(10) NOT NULL,
    Lan_thi INT NOT NULL DEFAULT 1,
    Dot_thi INT NOT NULL DEFAULT 1
)
GO
