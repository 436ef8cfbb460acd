Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Makes a fresh stand-in database from db/TELVILIO.sql in a temporary folder, points Connect at it,
''' and works the catalogs of departments, subjects and teachers through the library's BLL classes.
''' </summary>
Module Program
    Sub Main()
        Dim Dir As New DirectoryInfo(AppContext.BaseDirectory)
        ' The loop climbs parent folders until it finds db/TELVILIO.sql, so the script must sit in
        ' the output folder or one of its ancestors.
        Do Until File.Exists(Path.Combine(Dir.FullName, "db", "TELVILIO.sql"))
            Dir = Dir.Parent
        Loop
        ' The "N" format writes the Guid as 32 hex digits without hyphens, so each run gets its
        ' own database file.
        Dim DbPath As String = Path.Combine(Path.GetTempPath(), "telvilio-example-" & Guid.NewGuid().ToString("N") & ".db")
        ' Factory and ConnectionString must both be set before the first Connect call, because
        ' every query below, including the script batches, goes through Connect.
        TELVILIOConnect.Connect.Factory = SqlServerStandIn.SqlServerStandInFactory.Instance
        TELVILIOConnect.Connect.ConnectionString = "Data Source=" & DbPath
        Dim Script As String = File.ReadAllText(Path.Combine(Dir.FullName, "db", "TELVILIO.sql"))
        ' Multiline makes ^ and $ match at each line, so only lines that hold nothing but GO, in
        ' any letter case, split the script into batches.
        For Each Batch As String In Regex.Split(Script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            ' Splitting can leave empty or whitespace-only pieces, for example the text after a
            ' final GO line, and those are not sent to the database.
            If Batch.Trim() <> "" Then TELVILIOConnect.Connect.Execute(Batch)
        Next

        Dim BoMon As New Bo_mon_BLL
        ' Insert returns the new department's ID, and the later inserts use these IDs in their
        ' ID_bm fields.
        Dim ID_toan As Integer = BoMon.Insert(New Bo_mon_model With {.Bo_mon = "Toan", .ID_khoa = 1})
        Dim ID_ly As Integer = BoMon.Insert(New Bo_mon_model With {.Bo_mon = "Vat ly", .ID_khoa = 1})
        Dim ID_hoa As Integer = BoMon.Insert(New Bo_mon_model With {.Bo_mon = "Hoa hoc", .ID_khoa = 2})
        Console.WriteLine("Departments added: {0}, {1}, {2}", ID_toan, ID_ly, ID_hoa)
        Console.WriteLine("Rename department {0}: {1}", ID_ly, BoMon.Update(New Bo_mon_model With {.ID_bm = ID_ly, .Bo_mon = "Vat ly ky thuat", .ID_khoa = 1}))
        ' ID_hoa is deleted here but is still used later, by the HH1 subject insert and the third
        ' teacher insert.
        Console.WriteLine("Delete department {0}: {1}", ID_hoa, BoMon.Delete(ID_hoa))
        For Each bm As Bo_mon_model In BoMon.SelectAll
            Console.WriteLine("  department {0}  {1}  (faculty {2})", bm.ID_bm, bm.Bo_mon, bm.ID_khoa)
        Next

        Dim MonHoc As New Mon_hoc_BLL
        Dim ID_gt As Integer = MonHoc.Insert(New Mon_hoc_model With {.Ky_hieu = "GT1", .Ten_mon = "Giai tich 1", .ID_bm = ID_toan})
        Dim ID_ds As Integer = MonHoc.Insert(New Mon_hoc_model With {.Ky_hieu = "DS1", .Ten_mon = "Dai so", .ID_bm = ID_toan})
        Dim ID_vl As Integer = MonHoc.Insert(New Mon_hoc_model With {.Ky_hieu = "VL1", .Ten_mon = "Vat ly dai cuong", .ID_bm = ID_ly})
        Dim ID_hh As Integer = MonHoc.Insert(New Mon_hoc_model With {.Ky_hieu = "HH1", .Ten_mon = "Hoa dai cuong", .ID_bm = ID_hoa})
        Console.WriteLine("Subjects added: {0}, {1}, {2}, {3}", ID_gt, ID_ds, ID_vl, ID_hh)
        Console.WriteLine("Change subject {0}: {1}", ID_ds, MonHoc.Update(New Mon_hoc_model With {.ID_mon = ID_ds, .Ky_hieu = "DS1", .Ten_mon = "Dai so tuyen tinh", .Ten_viet_tat = "DSTT", .ID_bm = ID_toan}))
        Console.WriteLine("Delete subject {0}: {1}", ID_hh, MonHoc.Delete(ID_hh))
        For Each mh As Mon_hoc_model In MonHoc.SelectAll
            Console.WriteLine("  subject {0}  {1}  {2}  [{3}]  (department {4})", mh.ID_mon, mh.Ky_hieu, mh.Ten_mon, mh.Ten_viet_tat, mh.ID_bm)
        Next

        Dim GiaoVien As New Giao_vien_BLL
        Dim ID_a As Integer = GiaoVien.Insert(New Giao_vien_model With {.Ma_cb = "GV01", .Ho_ten = "Nguyen Van An", .ID_bm = ID_toan})
        Dim ID_b As Integer = GiaoVien.Insert(New Giao_vien_model With {.Ma_cb = "GV02", .Ho_ten = "Tran Thi Binh", .ID_bm = ID_ly})
        Dim ID_c As Integer = GiaoVien.Insert(New Giao_vien_model With {.Ma_cb = "GV03", .Ho_ten = "Le Van Cuong", .ID_bm = ID_hoa})
        Console.WriteLine("Teachers added: {0}, {1}, {2}", ID_a, ID_b, ID_c)
        Console.WriteLine("Change teacher {0}: {1}", ID_b, GiaoVien.Update(New Giao_vien_model With {.ID_cb = ID_b, .Ma_cb = "GV02", .Ho_ten = "Tran Thi Bich", .ID_bm = ID_ly}))
        Console.WriteLine("Delete teacher {0}: {1}", ID_c, GiaoVien.Delete(ID_c))
        For Each gv As Giao_vien_model In GiaoVien.SelectAll
            Console.WriteLine("  teacher {0}  {1}  {2}  (department {3})", gv.ID_cb, gv.Ma_cb, gv.Ho_ten, gv.ID_bm)
        Next

        ' The array literal links teacher ID_a to three subjects in turn, and each resulting link
        ' is printed.
        For Each ID_mon As Integer In {ID_gt, ID_ds, ID_vl}
            Console.WriteLine("Teacher {0} now teaches subject {1}: link {2}", ID_a, ID_mon, GiaoVien.Insert_MonDay(New Giao_vien_mon_day_model With {.ID_cb = ID_a, .ID_mon = ID_mon}))
        Next
        ' Removing the VL1 link after adding all three means the two lists printed next show the
        ' effect of both adding and removing links.
        Console.WriteLine("Teacher {0} stops teaching subject {1}: {2}", ID_a, ID_vl, GiaoVien.Delete_MonDay(New Giao_vien_mon_day_model With {.ID_cb = ID_a, .ID_mon = ID_vl}))
        PrintMonDay("Teacher " & ID_a & " teaches:", GiaoVien.Select_MonDay_ByGiaoVien(ID_a))
        PrintMonDay("Teacher " & ID_a & " does not teach yet:", GiaoVien.Select_MonChuaDay_ByGiaoVien(ID_a))

        ' Pooled SQLite connections can keep the file open, so the pools are cleared before
        ' File.Delete removes the temporary database.
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        File.Delete(DbPath)
    End Sub

    ''' <summary>
    ''' PrintMonDay prints the title and then one line per subject, so an empty list prints only the
    ''' title.
    ''' </summary>
    Sub PrintMonDay(ByVal Title As String, ByVal list As List(Of Giao_vien_mon_day_model))
        Console.WriteLine(Title)
        For Each md As Giao_vien_mon_day_model In list
            Console.WriteLine("  subject {0}  {1}  {2}", md.ID_mon, md.Ky_hieu, md.Ten_mon)
        Next
    End Sub
End Module
