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

-- ==== credit classes and teaching sessions ====

-- ==== event sets, merged classes, class timetables ====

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
    So_hoc_trinh FLOAT NOT NULL DEFAULT 0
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
    Ly_do_khong_duyet NVARCHAR(500) NULL,
    Ngay_duyet DATETIME NULL
)
GO
CREATE PROCEDURE E_DangkyDayBu_Select_BySTATUS
    @Status INT,
    @Hoc_ky INT,
    @Nam_hoc NVARCHAR(10)
AS
BEGIN
    SELECT d.ID, d.ID_lop_tc, d.ID_cb, d.Ngay_day_bu, d.Tiet, d.So_tiet, d.ID_phong, d.Hoc_ky, d.Nam_hoc,
        d.Status, d.Trang_thai, d.Nguoi_duyet, d.Ly_do_khong_duyet, d.Ngay_duyet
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
    UPDATE E_DangKyDayBu SET Status = @Status, Nguoi_duyet = @Nguoi_duyet, Ly_do_khong_duyet = @Ly_do_khong_duyet,
        Ngay_duyet = GETDATE()
    WHERE ID = @ID
END
GO

-- ==== grades ====

