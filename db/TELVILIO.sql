-- The database of the library, in T-SQL for SQL Server. Batches are separated by lines holding only GO.
-- Each part of the library has its section below; a table stands once, in the section that first needed it.

-- ==== catalogs: departments, subjects, faculties, teachers ====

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

-- ==== plans: week plans, study periods, period times, plan grids ====

-- ==== credit classes and teaching sessions ====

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

-- ==== grades ====

