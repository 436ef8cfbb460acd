' Normalises the credit-course records of the term held in mKy_dang_ky and manages the class
' sessions of the schedule. The normalising methods read each credit class's student groups and
' compare the curriculum's credit count or the groups' training site with the course record. When
' they differ, the class is re-pointed to a matching record for the same subject and term, and the
' record is cloned when no match exists. Other methods derive a shared registration scope from the
' groups, merge back-to-back sessions, create placeholder sessions for classes active in week
' mTuan_thu, and fill and save sessions held in mlistSuKien. Private helpers copy, shift, rank and
' seed candidate sessions against the room list and the placement checks.
Imports System.Collections.Generic
Imports System.Data
Imports TELVILIO.Objects
Imports TELVILIOConnect.Connect

Namespace Bussines
Partial Public Class ThoiKhoaBieu_SYVEREL
  ''' <summary>
  ''' Chuan hoa quy ve 1 ma mon tin chi
  ''' </summary>
  Public Sub ChuanHoaMonTinChi()
    ' Each row is one credit class of the term joined to its current course record, so a course
    ' record shared by several classes appears once per class.
    Dim sqlSelect As String = "select mtc.*,ltc.ID_lop_tc,ltc.ID_lops from plan_montinchi_tc mtc join plan_loptinchi_tc ltc ON ltc.ID_mon_tc = mtc.ID_mon_tc where ky_dang_ky = " & mKy_dang_ky.ToString
    Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable(sqlSelect, False, TELVILIOConnect.CacheConnect.CacheExpiryTime.Hours5)
    For Each dr As DataRow In dt.Rows
      Dim ID_mon As Integer = dr("ID_mon")
      Dim ID_lops As String = dr("ID_lops").ToString
      Dim ID_lop_tc As Integer = dr("ID_lop_tc").ToString
      Dim ID_mon_tc As Integer = CInt(dr("ID_mon_tc"))
      Dim So_tin_chi As Integer = dr("So_tin_chi")
      ' GetSoTC returns 0 when no curriculum of the class's groups lists the subject. The test
      ' below then leaves the class untouched. For example, a record with 3 credits and a
      ' curriculum giving 2 moves the class to the subject's 2-credit record.
      Dim So_tin_chi_new = GetSoTC(ID_lops, ID_mon)
      If So_tin_chi <> So_tin_chi_new And So_tin_chi_new > 0 Then
        ' This lookup matches subject, credits and term only, not the training site. It is kept in
        ' sqlSelect so the insert branch can run it again to find the copy.
        sqlSelect = "Select ID_mon_tc FROM plan_montinchi_tc where So_tin_chi=" & So_tin_chi_new & " AND ID_mon=" & ID_mon.ToString & " AND Ky_dang_ky=" & mKy_dang_ky.ToString
        Dim dtCheck As DataTable = TELVILIOConnect.Connect.SelectTable(sqlSelect, False, TELVILIOConnect.CacheConnect.CacheExpiryTime.Hours5)
        If dtCheck.Rows.Count > 0 Then
          ' When several records match, the first row returned is used.
          Dim ID_mon_tc_new As Integer = dtCheck.Rows(0)("ID_mon_tc")
          Dim sqlUpd As String = "UPDATE plan_loptinchi_tc SET ID_mon_tc=" & ID_mon_tc_new & " WHERE ID_lop_tc=" & ID_lop_tc.ToString
          TELVILIOConnect.Connect.Execute(sqlUpd)
        Else
          Dim sqlInsert As String = "insert into plan_montinchi_tc(Ky_dang_ky,Ky_hieu_lop_tc,ID_mon,So_tin_chi,He_so,So_tien,Ly_thuyet,Thuc_hanh,Bai_tap,Bai_tap_lon,Locked,Elearning,Ngay_dang_ky,Ghi_chu,ID_co_so_dao_tao) "
          ' The copy keeps every field of the old record except the credits.
          sqlInsert = sqlInsert & "select Ky_dang_ky,Ky_hieu_lop_tc,ID_mon," & So_tin_chi_new & ",He_so,So_tien,Ly_thuyet,Thuc_hanh,Bai_tap,Bai_tap_lon,Locked,Elearning,Ngay_dang_ky,Ghi_chu,ID_co_so_dao_tao from plan_montinchi_tc where ID_mon_tc=" & ID_mon_tc
          TELVILIOConnect.Connect.Execute(sqlInsert)
          ' Re-runs the same lookup to read the new record's ID. The class is re-pointed only if a
          ' row comes back.
          dtCheck = TELVILIOConnect.Connect.SelectTable(sqlSelect, False, TELVILIOConnect.CacheConnect.CacheExpiryTime.Hours5)
          If dtCheck.Rows.Count > 0 Then
            Dim ID_mon_tc_new As Integer = dtCheck.Rows(0)("ID_mon_tc")
            Dim sqlUpd As String = "UPDATE plan_loptinchi_tc SET ID_mon_tc=" & ID_mon_tc_new & " WHERE ID_lop_tc=" & ID_lop_tc.ToString
            TELVILIOConnect.Connect.Execute(sqlUpd)
          End If
        End If
      End If
    Next
  End Sub
  ''' <summary>
  ''' Works on one class and compares training sites only. The class moves to a record of the same
  ''' subject and term whose site is the one its groups give.
  ''' </summary>
  Public Sub ChuanHoaMonTinChi_New(ID_lop_tc As Integer)
    Dim sqlSelect As String = "select mtc.*,ltc.ID_lop_tc,ltc.ID_lops from plan_montinchi_tc mtc join plan_loptinchi_tc ltc ON ltc.ID_mon_tc = mtc.ID_mon_tc where ky_dang_ky = " & mKy_dang_ky.ToString & " AND ltc.ID_lop_tc=" & ID_lop_tc
    Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable(sqlSelect, False, TELVILIOConnect.CacheConnect.CacheExpiryTime.Hours5)
    For Each dr As DataRow In dt.Rows
      Dim ID_mon As Integer = dr("ID_mon")
      Dim ID_lops As String = dr("ID_lops").ToString
      Dim ID_mon_tc As Integer = CInt(dr("ID_mon_tc"))
      Dim So_tin_chi As Integer = dr("So_tin_chi")
      Dim ID_co_so As Integer = dr("ID_co_so_dao_tao")
      Dim So_tin_chi_new = GetSoTC(ID_lops, ID_mon)
      ' GetID_co_so gives 0 when no group has a site. With a current site of 2 and groups at site
      ' 3, the class moves to a site-3 record of the same subject and term.
      Dim ID_co_so_moi As Integer = GetID_co_so(ID_lops)
      If ID_co_so_moi <> ID_co_so Then
        ' The whole choice runs server-side in one batch. An existing record (TOP 1) is reused;
        ' otherwise the old record is cloned with the new site and @@IDENTITY captured. The class
        ' is updated only when the variable ends up above 0, so a NULL leaves it as it was.
        TELVILIOConnect.Connect.Execute(" DECLARE @ID_mon_tc_new INT " _
                        & " IF EXISTS(SELECT ID_mon_tc FROM PLAN_MonTinChi_TC WHERE Ky_dang_ky = " & mKy_dang_ky & " AND ID_mon = " & ID_mon & " AND ID_co_so_dao_tao = " & ID_co_so_moi & " )" _
                        & "      BEGIN" _
                        & "          SET @ID_mon_tc_new = (SELECT TOP 1 ID_mon_tc FROM PLAN_MonTinChi_TC WHERE Ky_dang_ky = " & mKy_dang_ky & " AND ID_mon = " & ID_mon & " AND ID_co_so_dao_tao = " & ID_co_so_moi & " )" _
                        & "     END" _
                        & "  ELSE " _
                        & "      BEGIN" _
                        & "          INSERT INTO PLAN_MonTinChi_TC(Ky_dang_ky,Ky_hieu_lop_tc,ID_mon,So_tin_chi,He_so,So_tien,Ly_thuyet,Thuc_hanh,Bai_tap,Bai_tap_lon,Locked,Elearning,Ngay_dang_ky,Ghi_chu,ID_co_so_dao_tao)" _
                        & "          SELECT Ky_dang_ky,Ky_hieu_lop_tc,ID_mon,So_tin_chi,He_so,So_tien,Ly_thuyet,Thuc_hanh,Bai_tap,Bai_tap_lon,Locked,Elearning,Ngay_dang_ky,Ghi_chu, " & ID_co_so_moi & " AS ID_co_so_dao_tao FROM PLAN_MonTinChi_TC WHERE ID_mon_tc = " & ID_mon_tc _
                        & "         SET @ID_mon_tc_new = (SELECT @@IDENTITY)" _
                        & "      END" _
                        & " IF @ID_mon_tc_new >0 " _
                        & "     BEGIN" _
                        & "         UPDATE PLAN_LopTinChi_TC SET ID_mon_tc = @ID_mon_tc_new WHERE ID_lop_tc = " & ID_lop_tc _
                        & "     END")

      End If

    Next
  End Sub
  ''' <summary>
  ''' Per-class version of the credit normalisation. Its lookup also requires the record's own
  ''' training site, and the copy's ID is read in the same batch as the insert.
  ''' </summary>
  Public Sub ChuanHoaMonTinChi(ID_lop_tc As Integer)
    Dim sqlSelect As String = "select mtc.*,ltc.ID_lop_tc,ltc.ID_lops from plan_montinchi_tc mtc join plan_loptinchi_tc ltc ON ltc.ID_mon_tc = mtc.ID_mon_tc where ky_dang_ky = " & mKy_dang_ky.ToString & " AND ltc.ID_lop_tc=" & ID_lop_tc
    Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable(sqlSelect, False, TELVILIOConnect.CacheConnect.CacheExpiryTime.Hours5)
    For Each dr As DataRow In dt.Rows
      Dim ID_mon As Integer = dr("ID_mon")
      Dim ID_lops As String = dr("ID_lops").ToString
      Dim ID_mon_tc As Integer = CInt(dr("ID_mon_tc"))
      Dim So_tin_chi As Integer = dr("So_tin_chi")
      Dim ID_co_so As Integer = dr("ID_co_so_dao_tao")
      Dim So_tin_chi_new = GetSoTC(ID_lops, ID_mon)
      If So_tin_chi <> So_tin_chi_new And So_tin_chi_new > 0 Then
        ' Restricting to ID_co_so keeps the class on a record at its current site, unlike the
        ' term-wide pass.
        sqlSelect = "Select ID_mon_tc FROM plan_montinchi_tc where So_tin_chi=" & So_tin_chi_new & " AND ID_mon=" & ID_mon.ToString & " AND ID_co_so_dao_tao = " & ID_co_so & " AND Ky_dang_ky=" & mKy_dang_ky.ToString
        Dim dtCheck As DataTable = TELVILIOConnect.Connect.SelectTable(sqlSelect, False, TELVILIOConnect.CacheConnect.CacheExpiryTime.Hours5)
        If dtCheck.Rows.Count > 0 Then
          Dim ID_mon_tc_new As Integer = dtCheck.Rows(0)("ID_mon_tc")
          Dim sqlUpd As String = "UPDATE plan_loptinchi_tc SET ID_mon_tc=" & ID_mon_tc_new & " WHERE ID_lop_tc=" & ID_lop_tc.ToString
          TELVILIOConnect.Connect.Execute(sqlUpd)
        Else
          Dim sqlInsert As String = "insert into plan_montinchi_tc(Ky_dang_ky,Ky_hieu_lop_tc,ID_mon,So_tin_chi,He_so,So_tien,Ly_thuyet,Thuc_hanh,Bai_tap,Bai_tap_lon,Locked,Elearning,Ngay_dang_ky,Ghi_chu,ID_co_so_dao_tao) "
          sqlInsert = sqlInsert & "select Ky_dang_ky,Ky_hieu_lop_tc,ID_mon," & So_tin_chi_new & ",He_so,So_tien,Ly_thuyet,Thuc_hanh,Bai_tap,Bai_tap_lon,Locked,Elearning,Ngay_dang_ky,Ghi_chu,ID_co_so_dao_tao from plan_montinchi_tc where ID_mon_tc=" & ID_mon_tc
          ' Appending the SELECT makes the insert batch return the new row's identity, which
          ' ExecuteScalar reads as the class's new course record.
          sqlInsert = sqlInsert & " Select @@Identity"
          Dim ID_mon_tc_new As Integer = CInt(TELVILIOConnect.Connect.ExecuteScalar(sqlInsert))
          Dim sqlUpd As String = "UPDATE plan_loptinchi_tc SET ID_mon_tc=" & ID_mon_tc_new & " WHERE ID_lop_tc=" & ID_lop_tc.ToString
          TELVILIOConnect.Connect.Execute(sqlUpd)
        End If
      End If

    Next
  End Sub
  ''' <summary>
  ''' The comma-joined group list is wrapped in commas and matched against ",ID_lop," so "3,12"
  ''' matches group 12 but not group 1 or 2. Quotes are doubled before the list goes into the SQL.
  ''' With DISTINCT, curricula that disagree give several rows and the first is taken; without ORDER
  ''' BY, which one is not fixed.
  ''' </summary>
  Private Function GetSoTC(ByVal ID_lops As String, ByVal ID_mon As Integer) As Integer
    Dim sqlSelect As String = "select distinct dtct.So_hoc_trinh from plan_chuongtrinhdaotaochitiet  dtct join stu_lop l ON l.ID_dt= dtct.ID_dt where ID_mon	 = " & ID_mon & " AND '," & ID_lops.Replace("'", "''") & ",' like N'%,' + CONVERT(nvarchar(5),l.ID_lop) + ',%'"
    Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable(sqlSelect, False, TELVILIOConnect.CacheConnect.CacheExpiryTime.Hours5)
    If dt.Rows.Count >= 1 Then
      Return dt.Rows(0)("So_hoc_trinh")
    End If
    Return 0
  End Function
  ''' <summary>
  ''' dbo.SplitString breaks the list on commas, and TOP 1 takes the site of one matching group with
  ''' no ordering. ISNULL makes the query return a single row with 0 when none matches, so Rows(0)
  ''' always exists.
  ''' </summary>
  Private Function GetID_co_so(ByVal ID_lops As String) As Integer
    Dim dtCheck As DataTable = TELVILIOConnect.Connect.SelectTable("SELECT ISNULL((SELECT TOP 1 ID_co_so_dt FROM STU_Lop WHERE ID_lop IN (SELECT ID_ FROM dbo.SplitString('" & ID_lops.Replace("'", "''") & "',','))),0) ", False, TELVILIOConnect.CacheConnect.CacheExpiryTime.Hours5)
    Return CInt(dtCheck.Rows(0)(0))
  End Function
  ''' <summary>
  ''' Ngày loptinchi vs giá trị truyền vào là null thì sẽ tự đặt giá trị sau khi chuẩn hóa bằng dữ liệu bên STU_Lop
  ''' </summary>
  ''' <param name="dtLopHeKhoaKhoaHoc">Nhận gttv bằng null</param>
  Public Sub CapNhatPhamViDangKy(ByVal ID_lop_tc As Integer, ByVal dtLopHeKhoaKhoaHoc As DataTable)
    Try
      ' When the class does not exist, no rows come back and nothing is written.
      Dim dt As DataTable = TELVILIOConnect.Connect.SelectTable("Select ID_lops,ID_lop_tc,ltc.ID_mon_tc,mtc.ID_mon,mtc.So_tin_chi,mh.Ky_hieu,mtc.Ky_dang_ky, mtc.ID_co_so_dao_tao FROM PLAN_LopTinChi_TC ltc JOIN PLAN_MonTinChi_TC mtc ON ltc.ID_mon_tc = mtc.ID_mon_tc JOIN dmMonHoc mh ON mh.ID_mon = mtc.ID_mon WHERE ID_lop_tc=" & ID_lop_tc, False, TELVILIOConnect.CacheConnect.CacheExpiryTime.Hours5)
      ' Callers that process many classes can pass the group table once. Otherwise every group is
      ' loaded here on each call.
      If IsNothing(dtLopHeKhoaKhoaHoc) Then
        dtLopHeKhoaKhoaHoc = TELVILIOConnect.Connect.SelectTable("Select ID_he,ID_khoa,Khoa_hoc,ID_chuyen_nganh,ID_lop FROM STU_Lop", False, TELVILIOConnect.CacheConnect.CacheExpiryTime.Hours5)
      End If
      If dt.Rows.Count > 0 Then
        ' Each comma entry is looked up on its own. Entries with no matching group are skipped and
        ' do not change the scope.
        Dim ID_lops() As String = dt.Rows(0)("ID_lops").ToString.Split(",")
        Dim ID_mon_tc As Integer = dt.Rows(0)("ID_mon_tc")
        Dim ID_mon As Integer = dt.Rows(0)("ID_mon")
        Dim So_tin_chi As Integer = dt.Rows(0)("So_tin_chi")
        Dim ID_co_so_dao_tao As Integer = dt.Rows(0)("ID_co_so_dao_tao")
        Dim ID_he As Integer = -1
        Dim ID_khoa As Integer = -1
        Dim Khoa_hoc As Integer = -1
        Dim ID_chuyen_nganh As Integer = -1
        Dim Ky_dang_ky As Integer = dt.Rows(0)("Ky_dang_ky")
        Dim Ky_hieu As String = dt.Rows(0)("Ky_hieu").ToString
        For i As Integer = 0 To ID_lops.Length - 1
          Dim LopStr As String = ID_lops(i)
          Dim rows() As DataRow = dtLopHeKhoaKhoaHoc.Select("ID_lop='" & LopStr & "'")
          If rows.Length > 0 Then

            ' Each field is -1 until a class sets it, keeps its value while the classes agree and
            ' drops to 0 on a mismatch. For example, 5,5 gives 5, and 5,6 and 5,6,6 give 0. A field
            ' no class set is written as 0.
            If ID_he = -1 Then
              ID_he = rows(0)("ID_he")
            ElseIf ID_he <> rows(0)("ID_he") Then
              ID_he = 0
            End If

            If ID_khoa = -1 Then
              ID_khoa = rows(0)("ID_khoa")
            ElseIf ID_khoa <> rows(0)("ID_khoa") Then
              ID_khoa = 0
            End If

            If Khoa_hoc = -1 Then
              Khoa_hoc = rows(0)("Khoa_hoc")
            ElseIf Khoa_hoc <> rows(0)("Khoa_hoc") Then
              Khoa_hoc = 0
            End If

            If ID_chuyen_nganh = -1 Then
              ID_chuyen_nganh = rows(0)("ID_chuyen_nganh")
            ElseIf ID_chuyen_nganh <> rows(0)("ID_chuyen_nganh") Then
              ID_chuyen_nganh = 0
            End If
          End If
        Next
        Try
          ' The scope is keyed on ID_mon_tc, so it is shared by every class on that course record.
          ' ID_nganh is always written as 0. A failure of this write reaches the caller.
          TELVILIOConnect.Connect.Execute(String.Format("IF NOT EXISTS(SELECT * FROM PLAN_PhamViDangKy_TC WHERE ID_mon_tc = {0}) 
   BEGIN 
       INSERT INTO PLAN_PhamViDangKy_TC(ID_mon_tc, ID_he,ID_khoa,Khoa_hoc,ID_nganh,ID_chuyen_nganh) VALUES ({0},{1},{2},{3},{4},{5}) 
   END 
ELSE 
   BEGIN 
       UPDATE PLAN_PhamViDangKy_TC SET ID_he = {1}, ID_khoa = {2}, Khoa_hoc = {3}, ID_nganh = {4}, ID_chuyen_nganh = {5} WHERE ID_mon_tc = {0} 
   END", ID_mon_tc, Math.Max(ID_he, 0), Math.Max(ID_khoa, 0), Math.Max(Khoa_hoc, 0), 0, Math.Max(ID_chuyen_nganh, 0)))
        Catch ex As Exception
          Throw
        End Try
      End If
    Catch ex As Exception
      Throw ex
    End Try

  End Sub
  ''' <summary>
  ''' Runs the merge for each class returned by the class BLL, one class at a time.
  ''' </summary>
  Public Sub ChuanHoaSuKienAll(ByVal Nam_hoc As String)
    For Each lop As LopTinChiModel In bllLopTinChi.GetListLopTinChi()
      ChuanHoaSuKienLopTinChi(lop.ID_lop_tc, Nam_hoc)
    Next
  End Sub
  ''' <summary>
  ''' Merges sessions of one class that continue each other: same weekday, period and room, with one
  ''' starting the week after the other ends. Weeks 1-5 and 6-10 become a single 1-10 session and
  ''' the second is deleted. When several continue a session, the one ending earliest is taken.
  ''' </summary>
  Public Sub ChuanHoaSuKienLopTinChi(ByVal ID_lop_tc As Integer, ByVal Nam_hoc As String)
    Dim listSK As List(Of Su_kienModel) = bllSuKienTinChi.GetListSuKienTheoLopTinChi(ID_lop_tc)
    Dim listDaXoa As New List(Of Integer)
    For i As Integer = 0 To listSK.Count - 1
      Dim sk As Su_kienModel = listSK(i)
      Dim listNoiTiep As List(Of Su_kienModel) = listSK.Where(Function(x) x.ID <> sk.ID AndAlso Not listDaXoa.Contains(x.ID) AndAlso x.Thu = sk.Thu AndAlso x.Tiet = sk.Tiet AndAlso x.ID_phong = sk.ID_phong AndAlso x.Tu_tuan = sk.Den_tuan + 1).OrderBy(Function(x) x.Den_tuan).ToList()
      If listNoiTiep.Count > 0 Then
        sk.Den_tuan = listNoiTiep(0).Den_tuan
        ' The extended session is saved before its continuation is deleted. The continuation is
        ' also removed from the BLL's session list so memory matches the database.
        bllSuKienTinChi.Update(sk, Nam_hoc)
        bllSuKienTinChi.Delete(listNoiTiep(0))
        bllSuKienTinChi.GetListSuKien().Remove(listNoiTiep(0))
        listDaXoa.Add(listNoiTiep(0).ID)
        ' Each merge restarts on a freshly loaded list, with an empty exclusion list, until no
        ' pair merges. The outer loop then carries on over its older snapshot, where listDaXoa
        ' keeps deleted sessions from being merged again.
        ChuanHoaSuKienLopTinChi(ID_lop_tc, Nam_hoc)
      End If
    Next
  End Sub
  ''' <summary>
  ''' For each class whose week range covers mTuan_thu, adds unplaced sessions until the class has
  ''' So_buoi_tuan of them in mlistSuKien. With 3 per week and 1 existing, two are created. When the
  ''' count is already reached, the loop runs zero times. FillDataLopToSuKien runs afterwards, so
  ''' new sessions get their display fields.
  ''' </summary>
  Public Sub TaoSuKien()
    For Each lop As LopTinChiModel In bllLopTinChi.GetListLopTinChi()
      Dim listSK As List(Of Su_kienModel) = mlistSuKien.Where(Function(x) x.ID_lop_tc = lop.ID_lop_tc).ToList()
      If mTuan_thu >= lop.Tu_tuan And mTuan_thu <= lop.Den_tuan Then
        For i As Integer = 0 To lop.So_buoi_tuan - listSK.Count - 1
          Dim sk As New Su_kienModel
          sk.ID_lop_tc = lop.ID_lop_tc
          sk.ID_phong = 0
          sk.ID_phong_th = 0
          sk.isXep = False
          sk.LichHoc = String.Empty
          sk.So_phong = String.Empty
          sk.So_phong_th = String.Empty
          sk.So_tiet = 5
          ' Day and period -1 with isXep False mark the session as not yet placed.
          sk.Thu = -1
          sk.Tiet = -1
          sk.ID_cb = lop.ID_cb
          sk.Tu_tuan = lop.Tu_tuan
          sk.Den_tuan = lop.Den_tuan
          bllSuKienTinChi.AddSuKien(sk)
          ' The insert returns the database ID, which the session keeps so later saves update it
          ' instead of inserting.
          sk.ID = bllSuKienTinChi.Insert(sk)
        Next
      End If
    Next
    FillDataLopToSuKien()
  End Sub
  ''' <summary>
  ''' Copies each class's display fields into its sessions, sets the room name, and numbers sessions
  ''' from 1 in their order within the class before SetLichHoc builds the schedule text. Any
  ''' exception ends the loop and is discarded, so later classes keep their old fields.
  ''' </summary>
  Public Sub FillDataLopToSuKien()
    Try
      For Each lop As LopTinChiModel In bllLopTinChi.GetListLopTinChi()
        Dim listSK As List(Of Su_kienModel) = mlistSuKien.Where(Function(x) x.ID_lop_tc = lop.ID_lop_tc).ToList()
        For Each sk As Su_kienModel In listSK
          sk.ID_dts = lop.ID_dts
          sk.ID_lops = lop.ID_lops
          sk.STT_Lop = lop.STT_lop
          sk.So_phong = bllPhongHoc.Tim_Ten_phong(sk.ID_phong)
          sk.Ten_lop_tc = lop.Ten_lop_tc
          sk.Ten_mon = lop.Ten_mon
          sk.Ten_viet_tat = lop.Ten_viet_tat
          sk.Ky_hieu = lop.Ky_hieu
          ' IndexOf makes Buoi_so the 1-based position of the session in its class's list.
          sk.Buoi_so = listSK.IndexOf(sk) + 1
          sk.SetLichHoc()
        Next
        If IsNothing(mlistKhoaHoc) Then mlistKhoaHoc = New List(Of Integer)
        If IsNothing(mlistID_chuong_trinh) Then mlistID_chuong_trinh = New List(Of Integer)
        If IsNothing(mlistID_chuyen_nganh) Then mlistID_chuyen_nganh = New List(Of Integer)
      Next
    Catch ex As Exception
      Dim msg As String = ex.Message
    End Try
  End Sub
  Public Sub SaveChanges(ByVal Nam_hoc As String)
    ' Only placed sessions are written. A session with ID 0 is inserted and keeps its new ID, and
    ' any other is updated.
    For Each sk As Su_kienModel In mlistSuKien
      If sk.isXep Then
        If sk.ID = 0 Then
          sk.ID = bllSuKienTinChi.Insert(sk)
        Else
          bllSuKienTinChi.Update(sk, Nam_hoc)
        End If
      End If
    Next
  End Sub
  ''' <summary>
  ''' Returns the shared session list itself, so changes by the caller change this object's state.
  ''' </summary>
  Public Function GetListSuKien() As List(Of Su_kienModel)
    Return mlistSuKien
  End Function
  Public Function GetKhTuan() As KeHoachTuan_BLL
    Return _khTuan
  End Function
  ''' <summary>
  ''' Moves a weekday forward by so_ngay, wrapping past Thu_ket_thuc. If Thu_ket_thuc is 7: 5+1
  ''' gives 6, 7+1 stays 7, and 7+2 gives 1. Only one wrap is applied.
  ''' </summary>
  Public Function AddThu(ByVal thu As Integer, ByVal so_ngay As Integer) As Integer
    thu = thu + so_ngay
    If thu = Thu_ket_thuc + 1 Then
      thu = Thu_ket_thuc
      Return thu
    Else
      If thu > Thu_ket_thuc Then thu = thu - Thu_ket_thuc - 1
      Return thu
    End If
  End Function
  Private Function LaiGhep1(ByVal skP As Su_kienModel, ByVal skM As Su_kienModel) As Su_kienModel
    Dim sk As New Su_kienModel
    ' The JSON round trip makes a separate copy, so setting the room does not change skP.
    sk = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Su_kienModel)(Newtonsoft.Json.JsonConvert.SerializeObject(skP))
    sk.ID_phong = skM.ID_phong
    Return sk
  End Function
  Private Function LaiGhep2(ByVal skP As Su_kienModel, ByVal skM As Su_kienModel) As Su_kienModel
    Dim sk As New Su_kienModel
    ' Separate copy of skP that takes its day and period from skM.
    sk = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Su_kienModel)(Newtonsoft.Json.JsonConvert.SerializeObject(skP))
    sk.Thu = skM.Thu
    sk.Tiet = skM.Tiet
    Return sk
  End Function
  ''' <summary>
  ''' Returns a copy shifted forward in the week. The step is 1 for a class with one session,
  ''' otherwise the day range divided by the class's session count. With start 2, end 7 and 2
  ''' sessions, 5/2 = 2.5 and CInt rounds it to 2.
  ''' </summary>
  Private Function DotBien(ByVal sk As Su_kienModel) As Su_kienModel
    Dim skMoi As Su_kienModel = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Su_kienModel)(Newtonsoft.Json.JsonConvert.SerializeObject(sk))
    If mlistSuKien.Where(Function(x) x.ID_lop_tc = sk.ID_lop_tc).Count() = 1 Then
      skMoi.Thu = AddThu(skMoi.Thu, 1)
    Else
      skMoi.Thu = AddThu(skMoi.Thu, CInt((Thu_ket_thuc - Thu_bat_dau) / mlistSuKien.Where(Function(x) x.ID_lop_tc = sk.ID_lop_tc).Count()))
    End If
    skMoi.Tiet = sk.Tiet
    Return skMoi
  End Function
  ''' <summary>
  ''' Ranks two candidates by checks in priority order: teacher, room, curriculum, adjacency, then
  ''' retake cohort. The first check that exactly one of them passes decides. If every check ties,
  ''' sk1 is returned.
  ''' </summary>
  Private Function getBetter(ByVal sk1 As Su_kienModel, ByVal sk2 As Su_kienModel) As Su_kienModel
    If isGiaoVienOK(sk1, sk1.ID_cb, sk1.Thu, sk1.Tiet) Then
      If Not isGiaoVienOK(sk2, sk2.ID_cb, sk2.Thu, sk2.Tiet) Then Return sk1
    Else
      If isGiaoVienOK(sk2, sk2.ID_cb, sk2.Thu, sk2.Tiet) Then Return sk2
    End If
    If isPhongHocOK(sk1, CInt(sk1.ID_cb), sk1.Thu, sk1.Tiet, False) Then
      If Not isPhongHocOK(sk2, CInt(sk2.ID_cb), sk2.Thu, sk2.Tiet, False) Then Return sk1
    Else
      If isPhongHocOK(sk2, CInt(sk2.ID_cb), sk2.Thu, sk2.Tiet, False) Then Return sk2
    End If
    If isChuongTrinhDaoTaoOK(sk1, sk1.Thu, sk1.Tiet) Then
      If Not isChuongTrinhDaoTaoOK(sk2, sk2.Thu, sk2.Tiet) Then Return sk1
    Else
      If isChuongTrinhDaoTaoOK(sk2, sk2.Thu, sk2.Tiet) Then Return sk2
    End If
    If isLienNhau(sk1, sk1.ID_cb, sk1.Thu, sk1.Tiet) Then
      If Not isLienNhau(sk2, sk2.ID_cb, sk2.Thu, sk2.Tiet) Then Return sk1
    Else
      If isLienNhau(sk2, sk2.ID_cb, sk2.Thu, sk2.Tiet) Then Return sk2
    End If
    If isKhoaHocHocLaiOK(sk1, sk1.Thu, sk1.Tiet) Then
      If Not isKhoaHocHocLaiOK(sk2, sk2.Thu, sk2.Tiet) Then Return sk1
    Else
      If isKhoaHocHocLaiOK(sk2, sk2.Thu, sk2.Tiet) Then Return sk2
    End If
    Return sk1
  End Function
  ''' <summary>
  ''' Seeds unplaced sessions. Days advance one at a time through AddThu, the period counter rises,
  ''' and rooms cycle through bllPhongHoc from index 0.
  ''' </summary>
  Private Function KhoiTao(ByVal listSuKien As List(Of Su_kienModel)) As List(Of Su_kienModel)
    Dim thu As Integer = Thu_bat_dau
    Dim tiet As Integer = 0
    Dim idxPhong As Integer = 0
    For Each sk As Su_kienModel In listSuKien
      If Not sk.isXep Then
        sk.Thu = thu
        thu = AddThu(thu, 1)
        sk.Tiet = tiet
        sk.ID_phong = bllPhongHoc(idxPhong).ID_phong
        idxPhong = idxPhong + 1
        If idxPhong >= bllPhongHoc.Count Then idxPhong = 0
        Dim isDoiTiet As Boolean = False
        ' A session that would cross the middle of the day, while the counter is still in the
        ' first half, is placed to end on the last period, and the counter jumps to the second
        ' half. With 10 periods and 5 per session, counter 1 gives 1+5 = 6 > 5.5, so the session
        ' starts at period 6 and the counter becomes CInt(6.5) = 6.
        If sk.Tiet + sk.So_tiet > (So_tiet_tren_ngay + 1) / 2 And tiet < (So_tiet_tren_ngay + 1) / 2 Then
          sk.Tiet = So_tiet_tren_ngay + 1 - sk.So_tiet
          tiet = CInt((So_tiet_tren_ngay + 1) / 2 + 1)
          isDoiTiet = True
        ElseIf sk.Tiet + sk.So_tiet > So_tiet_tren_ngay + 1 And tiet < So_tiet_tren_ngay + 1 Then
          sk.Tiet = So_tiet_tren_ngay + 1 - sk.So_tiet
          tiet = 0
          isDoiTiet = True
        End If
        If Not isDoiTiet Then tiet = tiet + 1
      End If
    Next
    Return listSuKien
  End Function
  ''' <summary>
  ''' A session is acceptable when teacher, room and curriculum checks all pass, checked in that
  ''' order with the first failure returning. Adjacency and retake checks are not required here.
  ''' </summary>
  Private Function isOKAll(ByVal sk As Su_kienModel) As Boolean
    If Not isGiaoVienOK(sk, sk.ID_cb, sk.Thu, sk.Tiet) Then
      Return False
    ElseIf Not isPhongHocOK(sk, CInt(sk.ID_cb), sk.Thu, sk.Tiet, False) Then
      Return False
    ElseIf Not isChuongTrinhDaoTaoOK(sk, sk.Thu, sk.Tiet) Then
      Return False
    Else
      Return True
    End If
  End Function
  ''' <summary>
  ''' Builds a separate class BLL for the same term with Tu_tuan passed as both week arguments, and
  ''' returns its class list.
  ''' </summary>
  Public Function GetListLopTinChiTuanSau(ByVal Tu_tuan As Integer) As List(Of LopTinChiModel)
    Dim bll As New LopTinChi_SYVEREL(mKy_dang_ky, Tu_tuan, Tu_tuan)
    Return bll.GetListLopTinChi()
  End Function
End Class
End Namespace
