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

-- ==== credit classes and teaching sessions ====

-- ==== event sets, merged classes, class timetables ====

-- ==== timetable: rooms, parameters, reports, make-up teaching ====

-- ==== grades ====

