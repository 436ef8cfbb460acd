Public Class SystemTests
    Inherits DatabaseTest

    ''' <summary>SaveLog is Friend and nothing in the library calls it yet: reached by reflection.</summary>
    <Fact>
    Public Sub C12_SaveLog_StoresTheUserActionWithTheUserAndWorkstation()
        Dim Common As Type = GetType(TELVILIO.Bussines.SuKienNguoiDung_Bussines).Assembly.GetType("TELVILIO.mdlCommon")
        CType(Common.GetField("gobjUser").GetValue(Nothing), TELVILIO.Objects.TELVILIOUsers).UserName = "admin"
        Common.GetMethod("SaveLog").Invoke(Nothing, New Object() {12, 1, "Sửa lịch"})
        Dim dt = Query("SELECT * FROM SYS_SuKienNguoiDung")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal({"7", "12", "1", "admin", "Sửa lịch"}, {"ID_phan_he", "Chuc_nang", "Su_kien", "UserName", "Noi_dung"}.Select(Function(c) dt.Rows(0)(c).ToString()))
        Assert.NotEqual("", dt.Rows(0)("May_tram").ToString())
    End Sub
End Class
