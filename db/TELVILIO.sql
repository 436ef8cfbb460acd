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

-- ==== grades ====

