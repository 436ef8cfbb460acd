''' <summary>Catalog jobs: departments, subjects, teachers and the subjects each teaches.</summary>
Public Class CatalogTests
    Inherits DatabaseTest

    <Fact>
    Public Sub Departments_InsertUpdateSelect()
        Dim bll As New Bo_mon_BLL
        ' Insert returns the new row's ID, which the Update below uses to reach the same
        ' department.
        Dim ID_bm As Integer = bll.Insert(New Bo_mon_model With {.Bo_mon = "Toan", .ID_khoa = 1})
        Assert.True(bll.Update(New Bo_mon_model With {.ID_bm = ID_bm, .Bo_mon = "Toan ung dung", .ID_khoa = 2}))
        ' Assert.Single shows the update rewrote the row instead of adding a second one, and
        ' ID_khoa moving from 1 to 2 shows every field was written.
        Dim bm As Bo_mon_model = Assert.Single(bll.SelectAll())
        Assert.Equal(ID_bm, bm.ID_bm)
        Assert.Equal("Toan ung dung", bm.Bo_mon)
        Assert.Equal(2, bm.ID_khoa)
    End Sub

    <Fact>
    Public Sub DeletingADepartment_RemovesOnlyThatOne()
        Exec("INSERT INTO dmBomon(Bo_mon, ID_khoa) VALUES (N'Toan', 1), (N'Ly', 1), (N'Hoa', 2)")
        ' The three rows get IDs 1, 2 and 3 in insert order, so ID 2 is 'Ly'.
        Assert.True(New Bo_mon_BLL().Delete(2))
        ' The expected order is by name, not by ID: 'Hoa' (ID 3) comes before 'Toan' (ID 1).
        Assert.Equal({"Hoa", "Toan"}, New Bo_mon_BLL().SelectAll().Select(Function(x) x.Bo_mon))
    End Sub

    <Fact>
    Public Sub Subjects_InsertUpdateSelectDelete()
        Dim bll As New Mon_hoc_BLL
        Dim ID_mon As Integer = bll.Insert(New Mon_hoc_model With {.Ky_hieu = "GT1", .Ten_mon = "Giai tich", .ID_bm = 1})
        ' A second subject with no department is added only so the delete below has a target,
        ' leaving one row for the count.
        Dim other As Integer = bll.Insert(New Mon_hoc_model With {.Ky_hieu = "VL1", .Ten_mon = "Vat ly"})
        Assert.True(bll.Update(New Mon_hoc_model With {.ID_mon = ID_mon, .Ky_hieu = "GT2", .Ten_mon = "Giai tich 2", .Ten_viet_tat = "GT", .ID_bm = 3}))
        ' First() must be the updated subject, so the comparison checks that Update wrote all five
        ' fields.
        Dim mh As Mon_hoc_model = bll.SelectAll().First()
        Assert.Equal({ID_mon, "GT2", "Giai tich 2", "GT", 3}, New Object() {mh.ID_mon, mh.Ky_hieu, mh.Ten_mon, mh.Ten_viet_tat, mh.ID_bm})
        Assert.True(bll.Delete(other))
        Assert.Equal(1, CInt(Query("SELECT COUNT(*) AS N FROM dmMonHoc").Rows(0)("N")))
    End Sub

    <Fact>
    Public Sub Teachers_AndTheSubjectsEachTeaches()
        ' The subjects are inserted directly so that ID_mon 2 is 'Vat ly', the name the teaching
        ' link must read back.
        Exec("INSERT INTO dmMonHoc(Ky_hieu, Ten_mon) VALUES (N'GT1', N'Giai tich'), (N'VL1', N'Vat ly')")
        Dim bll As New Giao_vien_BLL
        Dim ID_cb As Integer = bll.Insert(New Giao_vien_model With {.Ma_cb = "GV01", .Ho_ten = "Nguyen Van A", .ID_bm = 1})
        Assert.True(bll.Update(New Giao_vien_model With {.ID_cb = ID_cb, .Ma_cb = "GV01", .Ho_ten = "Nguyen Van B", .ID_bm = 2}))
        Assert.Equal("Nguyen Van B", Assert.Single(bll.SelectAll()).Ho_ten)

        Dim ID As Integer = bll.Insert_MonDay(New Giao_vien_mon_day_model With {.ID_cb = ID_cb, .ID_mon = 2})
        Dim md As Giao_vien_mon_day_model = Assert.Single(bll.Select_MonDay_ByGiaoVien(ID_cb))
        Assert.Equal({ID, ID_cb, 2}, {md.ID, md.ID_cb, md.ID_mon})
        Assert.Equal("Vat ly", md.Ten_mon)
        Assert.True(bll.Delete_MonDay(md))
        Assert.Empty(bll.Select_MonDay_ByGiaoVien(ID_cb))
        Assert.True(bll.Delete(ID_cb))
        Assert.Empty(bll.SelectAll())
    End Sub

    <Fact>
    Public Sub ASubjectTaught_IsNotAmongThoseNotTaught_OthersTeachersLinksDoNotCount()
        Exec("INSERT INTO dmMonHoc(Ky_hieu, Ten_mon) VALUES (N'A1', N'Mon A'), (N'B1', N'Mon B'), (N'C1', N'Mon C')")
        ' Teacher 2's link to subject 2 must not remove subject 2 from teacher 1's list of
        ' untaught subjects.
        Exec("INSERT INTO dmGiaoVienMonDay(ID_cb, ID_mon) VALUES (1, 1), (2, 2)")
        Dim bll As New Giao_vien_BLL
        Assert.Equal({1}, bll.Select_MonDay_ByGiaoVien(1).Select(Function(x) x.ID_mon))
        Assert.Equal({2, 3}, bll.Select_MonChuaDay_ByGiaoVien(1).Select(Function(x) x.ID_mon))
        ' Each untaught row carries the asked teacher's ID, 1, and not the ID of another teacher's
        ' link.
        Assert.All(bll.Select_MonChuaDay_ByGiaoVien(1), Sub(x) Assert.Equal(1, x.ID_cb))
    End Sub
End Class
