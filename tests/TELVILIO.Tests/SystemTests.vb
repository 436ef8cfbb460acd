''' <summary>
''' Calls mdlCommon's helpers by reflection, in the order their shared state needs: the user name is
''' set on gobjUser before SaveLog runs. SaveLog then writes one SYS_SuKienNguoiDung row with
''' ID_phan_he 7, the two codes, that user, the text and a non-empty May_tram. getDmGioHoc is chosen
''' by the runtime types of the arguments, and for period 0 it returns the start time set for the
''' term asked for: 06:45 for term 1 and 07:15 for term 2. GetTongTietTheoThanhPhan adds up the
''' columns named in the Loai_tiet table, and a DBNull adds nothing. GetThamSoNgauNhien gives 0
''' while Max is missing, and 9 once Min &gt;= 9 and Max &lt; 10 leave only 9.
''' </summary>
Public Class SystemTests
    Inherits DatabaseTest

    ''' <summary>The helpers of mdlCommon are Friend, and nothing in the library calls SaveLog yet: reached by reflection.</summary>
    <Fact>
    Public Sub SaveLog_StoresTheUserAction_PeriodHelpers_TakeTheTermAndTheirBounds()
        Dim Common As Type = GetType(TELVILIO.Bussines.SuKienNguoiDung_Bussines).Assembly.GetType("TELVILIO.mdlCommon")
        CType(Common.GetField("gobjUser").GetValue(Nothing), TELVILIO.Objects.TELVILIOUsers).UserName = "admin"
        Common.GetMethod("SaveLog").Invoke(Nothing, New Object() {12, 1, "Sửa lịch"})
        Dim dt = Query("SELECT * FROM SYS_SuKienNguoiDung")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal({"7", "12", "1", "admin", "Sửa lịch"}, {"ID_phan_he", "Chuc_nang", "Su_kien", "UserName", "Noi_dung"}.Select(Function(c) dt.Rows(0)(c).ToString()))
        Assert.NotEqual("", dt.Rows(0)("May_tram").ToString())

        ' Period 0 takes the override of the term asked for only (terms 1 and 2 of 2024-2025).
        Exec("INSERT INTO dmCaHoc(Ca) VALUES (0)")
        Exec("INSERT INTO dmGioHoc(Tiet, Gio_bat_dau, Ca) VALUES (0, '07:00', 0)")
        Exec("INSERT INTO PLAN_HocKyDangKy_TC(Hoc_ky, Nam_hoc) VALUES (1, N'2024-2025'), (2, N'2024-2025')")
        Exec("INSERT INTO dmGioHocRangBuoc(Tiet, ID_he, Hoc_ky, Nam_hoc, Gio_bat_dau) VALUES (0, 1, 1, N'2024-2025', '06:45'), (0, 1, 2, N'2024-2025', '07:15')")
        Dim Gio = Function(args As Object()) String.Join(",", CType(Common.GetMethod("getDmGioHoc", args.Select(Function(a) a.GetType()).ToArray()).Invoke(Nothing, args), DataTable).AsEnumerable().Select(Function(r) r("Gio_bat_dau")))
        Assert.Equal({"06:45", "07:15", "07:15"}, {Gio({1, 0}), Gio({2, 0}), Gio({2, "2024-2025", 0})})

        ' A null component adds nothing to the period sum; a missing bound gives 0; the bounds compare as numbers.
        Dim tp As New DataTable
        tp.Columns.Add("Loai_tiet")
        tp.Rows.Add("LT") : tp.Rows.Add("TH")
        Dim sv As New DataTable
        sv.Columns.Add("LT", GetType(Integer)) : sv.Columns.Add("TH", GetType(Integer))
        sv.Rows.Add(30, DBNull.Value)
        Assert.Equal(30, Common.GetMethod("GetTongTietTheoThanhPhan").Invoke(Nothing, {sv.Rows(0), tp}))
        Dim ts As New DataTable
        ts.Columns.Add("Ten_tham_so") : ts.Columns.Add("Gia_tri", GetType(Integer)) : ts.Columns.Add("Toan_tu")
        ts.Rows.Add("Min", 9, ">=")
        Dim NgauNhien = Function() Common.GetMethod("GetThamSoNgauNhien").Invoke(Nothing, {ts, "Min", "Max"})
        Assert.Equal(0, NgauNhien())
        ts.Rows.Add("Max", 10, "<")
        Assert.Equal(9, NgauNhien())
    End Sub
End Class
