' Loads Su_kienModel records for one Ky_dang_ky into an in-memory list, maps their weeks between
' the stored numbering and the in-period numbering, and writes single records back through stored
' procedures. Each loading constructor gets rows, either from the caller's table or from
' Scheduling_TC_DLL, and turns each row into a model with Converting. It appends each model with
' AddSuKien so that Index matches list position, then runs FillTuanTrongDot and loads the
' SuKienThi and LichMuonPhong tables. The week table cached in mdtTuTuanDenTuanTrongDot is shared
' by the Fill and ConvertToTuan methods, so a Fill call must come before any conversion. The
' Insert, Update and Delete methods each act on one model passed in and never touch the list.
Imports System.Data.SqlClient
Imports TELVILIOConnect
Imports TELVILIOConnect.CacheConnect
Imports TELVILIO.DataAccess
Namespace Bussines
Public Class SuKien_TinChi_SYVEREL

    ''' <summary>
    ''' Holds every model accepted by AddSuKien, in insertion order; each model's Index equals its
    ''' position here.
    ''' </summary>
    Private listSuKien As New List(Of Su_kienModel)

    Private DAL As New Scheduling_TC_DLL

    ''' <summary>
    ''' Inclusive bounds used by Converting: a row counts as placed only when Thu is in 0..6 and
    ''' Tiet is in 0..15.
    ''' </summary>
    Private Thu_bat_dau As Integer = 0
    Private Thu_ket_thuc As Integer = 6
    Private Tiet_bat_dau As Integer = 0
    Private Tiet_ket_thuc As Integer = 15

    Private mdtLichThi As DataTable
    Private mdtLichMuonPhong As DataTable

    ''' <summary>
    ''' Week mapping table, loaded once by whichever Fill method runs first and then reused; it
    ''' stays Nothing until a Fill call.
    ''' </summary>
    Private mdtTuTuanDenTuanTrongDot As DataTable

    ''' <summary>
    ''' Leaves the list empty and the week table Nothing, so the ConvertToTuan methods throw on a
    ''' null table until a Fill method has been called.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The caller's table must have ID_lop_tc, ID, Thu, Tiet, ID_phong, So_tiet, ID_mon, ID_cb,
    ''' So_phong, Tu_tuan, Den_tuan, Ten_lop_tc and Ho_ten. A table lacking any of them makes
    ''' Converting throw.
    ''' </summary>
    Public Sub New(dtSK As DataTable, Ky_dang_ky As Integer, Tu_tuan As Integer, Den_tuan As Integer)

        Dim obj As Su_kienModel

        ' An empty table yields an empty list; the first row Converting cannot read aborts the
        ' constructor, so no partly built object reaches the caller.
        For Each dr As DataRow In dtSK.Rows

            obj = Converting(dr)

            AddSuKien(obj)

        Next

        ' Runs after all rows are added because it walks listSuKien to set each model's in-period
        ' weeks.
        FillTuanTrongDot(Ky_dang_ky)

        mdtLichThi = DAL.SuKienThi(Ky_dang_ky)
        mdtLichMuonPhong = DAL.LichMuonPhong(Ky_dang_ky)

    End Sub

    Public Sub New(Ky_dang_ky As Integer, Tu_tuan As Integer, Den_tuan As Integer)
        Dim obj As Su_kienModel
        ' Same sequence as the table constructor, but the rows come from the database for the
        ' given week range.
        Dim dtSK As DataTable = DAL.SuKiensTinChi_Read_from_sukien(Ky_dang_ky, Tu_tuan, Den_tuan)
        For Each dr As DataRow In dtSK.Rows

            obj = Converting(dr)

            AddSuKien(obj)

        Next

        FillTuanTrongDot(Ky_dang_ky)

        mdtLichThi = DAL.SuKienThi(Ky_dang_ky)
        mdtLichMuonPhong = DAL.LichMuonPhong(Ky_dang_ky)
    End Sub

    Public Sub New(Ky_dang_ky As Integer, Tu_nam As Integer, Den_nam As Integer, Tu_tuan As Integer, Den_tuan As Integer)
        Dim obj As Su_kienModel
        ' Same as the constructor above, with the year range also passed to the read.
        Dim dtSK As DataTable = DAL.SuKiensTinChi_Read_from_sukien(Ky_dang_ky, Tu_nam, Den_nam, Tu_tuan, Den_tuan)
        For Each dr As DataRow In dtSK.Rows

            obj = Converting(dr)

            AddSuKien(obj)

        Next

        FillTuanTrongDot(Ky_dang_ky)

        mdtLichThi = DAL.SuKienThi(Ky_dang_ky)
        mdtLichMuonPhong = DAL.LichMuonPhong(Ky_dang_ky)
    End Sub

    Public Sub New(Ky_dang_ky As Integer)

        Dim obj As Su_kienModel
        ' Reads every record of the term, with no week or year filter.
        Dim dtSK As DataTable = DAL.SuKiensTinChi_Read_from_sukien(Ky_dang_ky)
        For Each dr As DataRow In dtSK.Rows

            obj = Converting(dr)

            AddSuKien(obj)

        Next

        FillTuanTrongDot(Ky_dang_ky)

        mdtLichThi = DAL.SuKienThi(Ky_dang_ky)
        mdtLichMuonPhong = DAL.LichMuonPhong(Ky_dang_ky)

    End Sub

    Public Sub AddSuKien(obj As Su_kienModel)

        ' Nothing is skipped without taking an index, so indexes stay gapless: adding to a list of
        ' 3 gives Index 3.
        If IsNothing(obj) = False Then

            obj.Index = listSuKien.Count
            listSuKien.Add(obj)

        End If

    End Sub

    ''' <summary>
    ''' Loads the week table if needed, then gives each listed model in-period weeks equal to its
    ''' stored weeks, with no lookup; the loaded table is what the ConvertToTuan methods read later.
    ''' </summary>
    Public Sub FillTuanTrongDot(Ky_dang_ky As Integer)

        If IsNothing(mdtTuTuanDenTuanTrongDot) Then

            Dim Params0(0) As SqlParameter
            Params0(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)

            ' The result is cached by Connect with the normal expiry, and the field keeps it for
            ' the life of this object.
            mdtTuTuanDenTuanTrongDot = Connect.SelectTableSP("PLAN_KeHoachTuan_LoadTuanTrongDot_ByKyDangKy", Params0, False, CacheExpiryTime.normal)

        End If

        For Each sk As Su_kienModel In listSuKien

            sk.Tu_tuan_trong_dot = sk.Tu_tuan
            sk.Den_tuan_trong_dot = sk.Den_tuan

        Next

    End Sub

    ''' <summary>
    ''' If a Fill method already loaded the table, as every loading constructor does, the cached
    ''' table is reused and the _PCQ procedure is not called.
    ''' </summary>
    Public Sub FillTuanTrongDotPCQ(Ky_dang_ky As Integer)

        If IsNothing(mdtTuTuanDenTuanTrongDot) Then

            Dim Params0(0) As SqlParameter
            Params0(0) = New SqlParameter("@Ky_dang_ky", Ky_dang_ky)

            mdtTuTuanDenTuanTrongDot = Connect.SelectTableSP("PLAN_KeHoachTuan_LoadTuanTrongDot_ByKyDangKy_PCQ", Params0, False, CacheExpiryTime.normal)

        End If

        For Each sk As Su_kienModel In listSuKien

            Dim Tu_tuan As Integer = sk.Tu_tuan
            Dim Den_tuan As Integer = sk.Den_tuan
            Dim Tu_nam As Integer = sk.Tu_nam
            Dim Den_nam As Integer = sk.Den_nam

            ' Matches on week number and year compared as text, so a stored week 3 matches the
            ' string 3 whatever the column type.
            For i As Integer = 0 To mdtTuTuanDenTuanTrongDot.Rows.Count - 1

                If mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu").ToString() = Tu_tuan.ToString() And mdtTuTuanDenTuanTrongDot.Rows(i).Item("Nam").ToString() = Tu_nam.ToString() Then
                    ' A non-numeric or null in-period week falls back to the stored week. IIf
                    ' evaluates both branches, which is harmless here because neither has side
                    ' effects.
                    sk.Tu_tuan_trong_dot = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu_trong_dot")), mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu_trong_dot"), sk.Tu_tuan)
                End If

                If mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu").ToString() = Den_tuan.ToString() And mdtTuTuanDenTuanTrongDot.Rows(i).Item("Nam").ToString() = Den_nam.ToString() Then
                    sk.Den_tuan_trong_dot = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu_trong_dot")), mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu_trong_dot"), sk.Den_tuan)
                    ' Scanning stops at the row that matches the end week. The start week is
                    ' mapped only if its row comes earlier in the table or is that same row;
                    ' otherwise Tu_tuan_trong_dot keeps its earlier value.
                    Exit For
                End If

            Next

        Next

    End Sub

    ''' <summary>
    ''' Reverses the mapping: it finds rows whose in-period week equals the model's and writes that
    ''' row's Tuan_thu back into Tu_tuan or Den_tuan. The loop never exits early, so when several
    ''' rows match, the last one wins. With no match, the stored weeks are left unchanged.
    ''' </summary>
    Public Sub ConvertToTuanInDB(sukien As Su_kienModel)

        For i As Integer = 0 To mdtTuTuanDenTuanTrongDot.Rows.Count - 1

            If mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu_trong_dot").ToString() = sukien.Tu_tuan_trong_dot.ToString() Then
                ' If Tuan_thu is not numeric, the in-period week itself becomes the stored week.
                sukien.Tu_tuan = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu")), mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu"), sukien.Tu_tuan_trong_dot)
            End If

            If mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu_trong_dot").ToString() = sukien.Den_tuan_trong_dot.ToString() Then
                sukien.Den_tuan = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu")), mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu"), sukien.Den_tuan_trong_dot)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Like ConvertToTuanInDB, but a row must also match the model's start or end year, so the
    ''' loaded table needs Tu_nam and Den_nam columns or Item throws.
    ''' </summary>
    Public Sub ConvertToTuanPCQInDB(sukien As Su_kienModel)

        For i As Integer = 0 To mdtTuTuanDenTuanTrongDot.Rows.Count - 1

            If mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu_trong_dot").ToString() = sukien.Tu_tuan_trong_dot.ToString() And mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tu_nam").ToString() = sukien.Tu_nam.ToString() Then
                sukien.Tu_tuan = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu")), mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu"), sukien.Tu_tuan_trong_dot)
            End If

            If mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu_trong_dot").ToString() = sukien.Den_tuan_trong_dot.ToString() And mdtTuTuanDenTuanTrongDot.Rows(i).Item("Den_nam").ToString() = sukien.Den_nam.ToString() Then
                sukien.Den_tuan = IIf(IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu")), mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu"), sukien.Den_tuan_trong_dot)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Returns Tuan_thu from the first row whose in-period week equals the argument, or 0 when no
    ''' row matches. Example: a row with Tuan_thu 23 and Tuan_thu_trong_dot 3 makes
    ''' ConvertToTuanInDB(3) return 23.
    ''' </summary>
    Public Function ConvertToTuanInDB(Tuan_thu As Integer) As Integer

        For i As Integer = 0 To mdtTuTuanDenTuanTrongDot.Rows.Count - 1

            If mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu_trong_dot").ToString() = Tuan_thu Then
                If IsNumeric(mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu_trong_dot")) Then
                    Return mdtTuTuanDenTuanTrongDot.Rows(i).Item("Tuan_thu")
                End If
            End If

        Next

        Return 0


    End Function

    ''' <summary>
    ''' Any exception reaches the caller. This includes a missing required column, a non-numeric
    ''' Loai_tiet or ID_co_so_dao_tao, and a failure in SetLichHoc.
    ''' </summary>
    Private Function Converting(dr As DataRow) As Su_kienModel

        Try
            Dim obj As New Su_kienModel
            obj.ID_lops = New List(Of Integer)

            ' Every IsNumeric test below also turns DBNull into the default, since a null is not
            ' numeric.
            obj.ID_lop_tc = IIf(IsNumeric(dr("ID_lop_tc").ToString()), dr("ID_lop_tc"), 0)
            If dr.Table.Columns.Contains("ID_lop_lt") Then
                obj.ID_lop_lt = IIf(IsNumeric(dr("ID_lop_lt")), dr("ID_lop_lt"), 0)
            End If
            obj.ID = IIf(IsNumeric(dr("ID")), dr("ID"), 0)
            ' A missing day or period becomes -1, which lies outside the bounds checked below, so
            ' such a row is never marked as placed.
            obj.Thu = IIf(IsNumeric(dr("Thu")), dr("Thu"), -1)
            obj.Tiet = IIf(IsNumeric(dr("Tiet")), dr("Tiet"), -1)

            obj.ID_phong = IIf(IsNumeric(dr("ID_phong")), dr("ID_phong"), 0)
            obj.ID_phong_th = 0
            obj.So_tiet = IIf(IsNumeric(dr("So_tiet")), dr("So_tiet"), 0)
            obj.ID_mon = IIf(IsNumeric(dr("ID_mon")), dr("ID_mon"), 0)
            ' A null teacher becomes an empty string, so GetListSuKienGiaoVien with an empty ID
            ' returns the records that have no teacher.
            obj.ID_cb = IIf(Not String.IsNullOrEmpty(dr("ID_cb").ToString()), dr("ID_cb").ToString(), "")

            ' DBNull.ToString gives an empty string, so a null room number or name never leaves
            ' the field as Nothing.
            obj.So_phong = dr("So_phong").ToString()

            obj.Tu_tuan = IIf(IsNumeric(dr("Tu_tuan")), dr("Tu_tuan"), 0)
            obj.Den_tuan = IIf(IsNumeric(dr("Den_tuan")), dr("Den_tuan"), 0)

            obj.So_phong_th = String.Empty

            obj.Ten_lop_tc = dr("Ten_lop_tc").ToString()
            obj.Ho_ten = dr("Ho_ten").ToString()

            If dr.Table.Columns.Contains("Ma_cb") Then obj.Ma_cb = dr("Ma_cb").ToString
            ' A null flag keeps the default, as the numeric columns above do.
            If dr.Table.Columns.Contains("isMonChung") AndAlso dr("isMonChung").ToString() <> "" Then obj.isMonChung = dr("isMonChung")

            ' The range test right after this sets isXep in every case, so the value read from
            ' Da_xep_lich does not survive.
            If dr.Table.Columns.Contains("Da_xep_lich") AndAlso dr("Da_xep_lich").ToString() <> "" Then obj.isXep = dr("Da_xep_lich")

            ' Example: Thu 2 and Tiet 5 give True; Thu -1 or Tiet 16 give False.
            If Thu_bat_dau <= obj.Thu And obj.Thu <= Thu_ket_thuc And Tiet_bat_dau <= obj.Tiet And obj.Tiet <= Tiet_ket_thuc Then
                obj.isXep = True
            Else
                obj.isXep = False
            End If

            'Get ID_ds
            If dr.Table.Columns.Contains("ID_lops") Then
                If dr("ID_lops").ToString() <> "" Then
                    ' Only positive integer tokens are kept; see GetListID_lopFromString. When the
                    ' column is absent or empty, ID_lops stays the empty list created above.
                    obj.ID_lops = GetListID_lopFromString(dr("ID_lops"))
                End If
            End If

            'Get ID_dt
            If dr.Table.Columns.Contains("ID_dts") Then
                If dr("ID_dts").ToString() <> "" Then
                    ' Unlike ID_lops, ID_dts is not preset, so it keeps the model's default when
                    ' the column is absent or empty.
                    obj.ID_dts = GetListID_dtFromString(dr("ID_dts"))
                End If
            End If

            If dr.Table.Columns.Contains("ID_co_so_dao_tao") Then
                If dr("ID_co_so_dao_tao").ToString() <> "" Then
                    ' CInt throws on non-numeric text, and that error reaches the caller.
                    obj.ID_co_so = CInt(dr("ID_co_so_dao_tao"))
                End If
            End If

            If dr.Table.Columns.Contains("Locked") Then
                If dr("Locked").ToString() <> "" Then
                    obj.Locked = dr("Locked")
                End If
            End If

            If dr.Table.Columns.Contains("Tu_ngay") Then
                If IsDate(dr("Tu_ngay").ToString()) Then
                    ' Text that IsDate rejects leaves Tu_ngay at the model's default, which the
                    ' insert methods send as DBNull when it equals Date.MinValue.
                    obj.Tu_ngay = CDate(dr("Tu_ngay").ToString())
                End If
            End If
            If dr.Table.Columns.Contains("Den_ngay") Then
                If IsDate(dr("Den_ngay").ToString()) Then
                    obj.Den_ngay = CDate(dr("Den_ngay").ToString())
                End If
            End If

            If dr.Table.Columns.Contains("Tu_nam") Then
                If dr("Tu_nam").ToString() <> "" Then
                    obj.Tu_nam = dr("Tu_nam")
                End If
            End If
            If dr.Table.Columns.Contains("Den_nam") Then
                If dr("Den_nam").ToString() <> "" Then
                    obj.Den_nam = dr("Den_nam")
                End If
            End If

            'Ghi chu
            If dr.Table.Columns.Contains("Ghi_chu") Then
                If dr("Ghi_chu").ToString() <> "" Then
                    obj.Ghi_chu = dr("Ghi_chu").ToString()
                End If
            End If

            'Loai tiet
            If dr.Table.Columns.Contains("Loai_tiet") Then
                If dr("Loai_tiet").ToString() <> "" Then
                    ' The enum cast accepts any integer, including one that has no named member.
                    obj.Loai_tiet = CType(CInt(dr("Loai_tiet").ToString()), eLOAI_TIET)
                End If
            End If

            'ID_loai_doi_tuong
            If dr.Table.Columns.Contains("ID_loai_doi_tuong") Then
                If dr("ID_loai_doi_tuong").ToString() <> "" Then
                    obj.ID_loai_doi_tuong = CInt(dr("ID_loai_doi_tuong").ToString())
                End If
            End If

            ' Called only after every field is filled, so it sees the complete row.
            obj.SetLichHoc()

            Return obj

        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Splits on commas and keeps each numeric token above zero, preserving order and duplicates.
    ''' Example: "12, 0,x,7,7" gives 12, 7, 7. An empty string gives an empty list. A token such as
    ''' 3.5 passes IsNumeric but makes Integer.Parse throw.
    ''' </summary>
    Public Function GetListID_dtFromString(ID_dts As String) As List(Of Integer)
        Dim list_ID_dts() As String = ID_dts.Split(",")
        Dim list_ID_dt As New List(Of Integer)

        For j As Integer = 0 To list_ID_dts.Length - 1
            If IsNumeric(list_ID_dts(j)) Then
                If Integer.Parse(list_ID_dts(j)) > 0 Then
                    list_ID_dt.Add(list_ID_dts(j))
                End If
            End If
        Next

        Return list_ID_dt

    End Function

    ''' <summary>
    ''' Same parsing rule as GetListID_dtFromString, applied to the ID_lops column.
    ''' </summary>
    Public Function GetListID_lopFromString(ID_lops As String) As List(Of Integer)

        Dim list_ID_ds() As String = ID_lops.Split(",")
        Dim list_ID_ds_out As New List(Of Integer)

        For j As Integer = 0 To list_ID_ds.Length - 1
            If IsNumeric(list_ID_ds(j)) Then
                If Integer.Parse(list_ID_ds(j)) > 0 Then
                    list_ID_ds_out.Add(list_ID_ds(j))
                End If
            End If
        Next

        Return list_ID_ds_out

    End Function

    ''' <summary>
    ''' Sends one new record and returns what Connect.ExecuteSP returns. Loai_tiet is always sent as
    ''' KHONG_XAC_DINH, whatever the model holds. Any exception is swallowed by the empty Catch and
    ''' the function ends without a Return, so the caller gets 0.
    ''' </summary>
    Public Function Insert(sk As Su_kienModel) As Integer

        Try

            Dim Params(11) As SqlParameter

            Params(0) = New SqlParameter("@ID_lop_tc", sk.ID_lop_tc)
            Params(1) = New SqlParameter("@Thu", sk.Thu)
            Params(2) = New SqlParameter("@Tiet", sk.Tiet)
            Params(3) = New SqlParameter("@ID_phong", sk.ID_phong)
            Params(4) = New SqlParameter("@So_tiet", sk.So_tiet)
            Params(5) = New SqlParameter("@Da_xep_lich", sk.isXep)
            Params(6) = New SqlParameter("@ID_cb", sk.ID_cb)
            Params(7) = New SqlParameter("@Loai_tiet", eLOAI_TIET.KHONG_XAC_DINH)
            Params(8) = New SqlParameter("@Tu_tuan", sk.Tu_tuan)
            Params(9) = New SqlParameter("@Den_tuan", sk.Den_tuan)
            Params(10) = New SqlParameter("@ID_loai_doi_tuong", sk.ID_loai_doi_tuong)
            Params(11) = New SqlParameter("@CreateUserName", gobjUser.UserName)

            Return Connect.ExecuteSP("PLAN_SuKienTinChi_SYVEREL_INSERT", Params)

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Like Insert, but it also sends Tu_ngay and Den_ngay, with Date.MinValue sent as DBNull, and
    ''' uses the V2 procedure. Errors return 0 the same way.
    ''' </summary>
    Public Function InsertV2(sk As Su_kienModel) As Integer

        Try

            Dim Params(13) As SqlParameter

            Params(0) = New SqlParameter("@ID_lop_tc", sk.ID_lop_tc)
            Params(1) = New SqlParameter("@Thu", sk.Thu)
            Params(2) = New SqlParameter("@Tiet", sk.Tiet)
            Params(3) = New SqlParameter("@ID_phong", sk.ID_phong)
            Params(4) = New SqlParameter("@So_tiet", sk.So_tiet)
            Params(5) = New SqlParameter("@Da_xep_lich", sk.isXep)
            Params(6) = New SqlParameter("@ID_cb", sk.ID_cb)
            Params(7) = New SqlParameter("@Loai_tiet", eLOAI_TIET.KHONG_XAC_DINH)
            Params(8) = New SqlParameter("@Tu_tuan", sk.Tu_tuan)
            Params(9) = New SqlParameter("@Den_tuan", sk.Den_tuan)

            Params(10) = New SqlParameter("@Tu_ngay", IIf(sk.Tu_ngay = Date.MinValue, DBNull.Value, sk.Tu_ngay))
            Params(11) = New SqlParameter("@Den_ngay", IIf(sk.Den_ngay = Date.MinValue, DBNull.Value, sk.Den_ngay))
            Params(12) = New SqlParameter("@ID_loai_doi_tuong", sk.ID_loai_doi_tuong)

            Params(13) = New SqlParameter("@CreateUserName", gobjUser.UserName)

            Return Connect.ExecuteSP("PLAN_SuKienTinChi_INSERT_V2", Params)

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' The only insert that sends the model's own Loai_tiet; it also sends both years and both
    ''' dates. An exception returns 0.
    ''' </summary>
    Public Function InsertPCQ(sk As Su_kienModel) As Integer

        Try
            ' Tu_nam, Den_nam
            Dim Params(15) As SqlParameter

            Params(0) = New SqlParameter("@ID_lop_tc", sk.ID_lop_tc)
            Params(1) = New SqlParameter("@Thu", sk.Thu)
            Params(2) = New SqlParameter("@Tiet", sk.Tiet)
            Params(3) = New SqlParameter("@ID_phong", sk.ID_phong)
            Params(4) = New SqlParameter("@So_tiet", sk.So_tiet)
            Params(5) = New SqlParameter("@Da_xep_lich", sk.isXep)
            Params(6) = New SqlParameter("@ID_cb", sk.ID_cb)
            Params(7) = New SqlParameter("@Loai_tiet", sk.Loai_tiet)
            Params(8) = New SqlParameter("@Tu_tuan", sk.Tu_tuan)
            Params(9) = New SqlParameter("@Den_tuan", sk.Den_tuan)

            Params(10) = New SqlParameter("@Tu_nam", sk.Tu_nam)
            Params(11) = New SqlParameter("@Den_nam", sk.Den_nam)
            Params(12) = New SqlParameter("@Tu_ngay", IIf(sk.Tu_ngay = Date.MinValue, DBNull.Value, sk.Tu_ngay))
            Params(13) = New SqlParameter("@Den_ngay", IIf(sk.Den_ngay = Date.MinValue, DBNull.Value, sk.Den_ngay))

            Params(14) = New SqlParameter("@ID_loai_doi_tuong", sk.ID_loai_doi_tuong)

            Params(15) = New SqlParameter("@CreateUserName", gobjUser.UserName)

            Return Connect.ExecuteSP("PLAN_SuKienTinChi_PCQ_INSERT", Params)

        Catch ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' Same procedure and parameters as InsertPCQ, except that Loai_tiet is fixed to
    ''' KHONG_XAC_DINH; the If blocks turn Date.MinValue into DBNull just as IIf does there.
    ''' </summary>
    Public Function InsertPCQ_XepTheoTuan(sk As Su_kienModel) As Integer

        Try
            ' Tu_nam, Den_nam
            Dim Params(15) As SqlParameter

            Params(0) = New SqlParameter("@ID_lop_tc", sk.ID_lop_tc)
            Params(1) = New SqlParameter("@Thu", sk.Thu)
            Params(2) = New SqlParameter("@Tiet", sk.Tiet)
            Params(3) = New SqlParameter("@ID_phong", sk.ID_phong)
            Params(4) = New SqlParameter("@So_tiet", sk.So_tiet)
            Params(5) = New SqlParameter("@Da_xep_lich", sk.isXep)
            Params(6) = New SqlParameter("@ID_cb", sk.ID_cb)
            Params(7) = New SqlParameter("@Loai_tiet", eLOAI_TIET.KHONG_XAC_DINH)
            Params(8) = New SqlParameter("@Tu_tuan", sk.Tu_tuan)
            Params(9) = New SqlParameter("@Den_tuan", sk.Den_tuan)

            Params(10) = New SqlParameter("@Tu_nam", sk.Tu_nam)
            Params(11) = New SqlParameter("@Den_nam", sk.Den_nam)
            If sk.Tu_ngay = Date.MinValue Then
                Params(12) = New SqlParameter("@Tu_ngay", DBNull.Value)
            Else
                Params(12) = New SqlParameter("@Tu_ngay", sk.Tu_ngay)
            End If
            If sk.Den_ngay = Date.MinValue Then
                Params(13) = New SqlParameter("@Den_ngay", DBNull.Value)
            Else
                Params(13) = New SqlParameter("@Den_ngay", sk.Den_ngay)
            End If
            Params(14) = New SqlParameter("@ID_loai_doi_tuong", sk.ID_loai_doi_tuong)

            Params(15) = New SqlParameter("@CreateUserName", gobjUser.UserName)

            Return Connect.ExecuteSP("PLAN_SuKienTinChi_PCQ_INSERT", Params)

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Calls the same procedure as Insert but with the two dates in place of ID_loai_doi_tuong and
    ''' CreateUserName, so the procedure receives a different parameter set. An exception returns 0.
    ''' </summary>
    Public Function InsertImportTkb(sk As Su_kienModel) As Integer

        Try

            Dim Params(11) As SqlParameter

            Params(0) = New SqlParameter("@ID_lop_tc", sk.ID_lop_tc)
            Params(1) = New SqlParameter("@Thu", sk.Thu)
            Params(2) = New SqlParameter("@Tiet", sk.Tiet)
            Params(3) = New SqlParameter("@ID_phong", sk.ID_phong)
            Params(4) = New SqlParameter("@So_tiet", sk.So_tiet)
            Params(5) = New SqlParameter("@Da_xep_lich", sk.isXep)
            Params(6) = New SqlParameter("@ID_cb", sk.ID_cb)
            Params(7) = New SqlParameter("@Loai_tiet", eLOAI_TIET.KHONG_XAC_DINH)
            Params(8) = New SqlParameter("@Tu_tuan", sk.Tu_tuan)
            Params(9) = New SqlParameter("@Den_tuan", sk.Den_tuan)
            Params(10) = New SqlParameter("@Tu_ngay", IIf(sk.Tu_ngay = Date.MinValue, DBNull.Value, sk.Tu_ngay))
            Params(11) = New SqlParameter("@Den_ngay", IIf(sk.Den_ngay = Date.MinValue, DBNull.Value, sk.Den_ngay))

            Return Connect.ExecuteSP("PLAN_SuKienTinChi_SYVEREL_INSERT", Params)

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Passes the caller's ID_kh through to the import procedure, with no dates and no user name;
    ''' an exception returns 0.
    ''' </summary>
    Public Function InsertImportTkb_2021(sk As Su_kienModel, ID_kh As Integer) As Integer

        Try

            Dim Params(10) As SqlParameter

            Params(0) = New SqlParameter("@ID_lop_tc", sk.ID_lop_tc)
            Params(1) = New SqlParameter("@Thu", sk.Thu)
            Params(2) = New SqlParameter("@Tiet", sk.Tiet)
            Params(3) = New SqlParameter("@ID_phong", sk.ID_phong)
            Params(4) = New SqlParameter("@So_tiet", sk.So_tiet)
            Params(5) = New SqlParameter("@Da_xep_lich", sk.isXep)
            Params(6) = New SqlParameter("@ID_cb", sk.ID_cb)
            Params(7) = New SqlParameter("@Loai_tiet", eLOAI_TIET.KHONG_XAC_DINH)
            Params(8) = New SqlParameter("@Tu_tuan", sk.Tu_tuan)
            Params(9) = New SqlParameter("@Den_tuan", sk.Den_tuan)
            Params(10) = New SqlParameter("@ID_kh", ID_kh)

            Return Connect.ExecuteSP("PLAN_SuKienTinChi_SYVEREL_INSERT_IMPORT_TKB", Params)

        Catch ex As Exception
        End Try

    End Function


    ''' <summary>
    ''' Updates the record identified by sk.ID, including its Loai_tiet, and passes Nam_hoc
    ''' unchanged. An exception returns 0.
    ''' </summary>
    Public Function Update(sk As Su_kienModel, Nam_hoc As String) As Integer

        Try

            Dim Params(13) As SqlParameter

            Params(0) = New SqlParameter("@ID_lop_tc", sk.ID_lop_tc)
            Params(1) = New SqlParameter("@Thu", sk.Thu)
            Params(2) = New SqlParameter("@Tiet", sk.Tiet)
            Params(3) = New SqlParameter("@ID_phong", sk.ID_phong)
            Params(4) = New SqlParameter("@So_tiet", sk.So_tiet)
            Params(5) = New SqlParameter("@Da_xep_lich", sk.isXep)
            Params(6) = New SqlParameter("@ID_cb", sk.ID_cb)
            Params(7) = New SqlParameter("@Loai_tiet", sk.Loai_tiet)
            Params(8) = New SqlParameter("@Tu_tuan", sk.Tu_tuan)
            Params(9) = New SqlParameter("@Den_tuan", sk.Den_tuan)
            Params(10) = New SqlParameter("@ID", sk.ID)
            Params(11) = New SqlParameter("@Nam_hoc", Nam_hoc)
            Params(12) = New SqlParameter("@ID_loai_doi_tuong", sk.ID_loai_doi_tuong)

            Params(13) = New SqlParameter("@ModifyUserName", gobjUser.UserName)

            Return Connect.ExecuteSP("PLAN_SuKienTinChi_SYVEREL_UPDATE", Params)

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Like Update, but it also sends years, dates, with Date.MinValue sent as DBNull, and Ghi_chu;
    ''' an exception returns 0.
    ''' </summary>
    Public Function UpdatePCQ(sk As Su_kienModel, Nam_hoc As String) As Integer

        Try

            Dim Params(18) As SqlParameter

            Params(0) = New SqlParameter("@ID_lop_tc", sk.ID_lop_tc)
            Params(1) = New SqlParameter("@Thu", sk.Thu)
            Params(2) = New SqlParameter("@Tiet", sk.Tiet)
            Params(3) = New SqlParameter("@ID_phong", sk.ID_phong)
            Params(4) = New SqlParameter("@So_tiet", sk.So_tiet)
            Params(5) = New SqlParameter("@Da_xep_lich", sk.isXep)
            Params(6) = New SqlParameter("@ID_cb", sk.ID_cb)
            Params(7) = New SqlParameter("@Loai_tiet", sk.Loai_tiet)
            Params(8) = New SqlParameter("@Tu_tuan", sk.Tu_tuan)
            Params(9) = New SqlParameter("@Den_tuan", sk.Den_tuan)
            Params(10) = New SqlParameter("@ID", sk.ID)
            Params(11) = New SqlParameter("@Nam_hoc", Nam_hoc)


            Params(12) = New SqlParameter("@Tu_nam", sk.Tu_nam)
            Params(13) = New SqlParameter("@Den_nam", sk.Den_nam)
            Params(14) = New SqlParameter("@Tu_ngay", IIf(sk.Tu_ngay = Date.MinValue, DBNull.Value, sk.Tu_ngay))
            Params(15) = New SqlParameter("@Den_ngay", IIf(sk.Den_ngay = Date.MinValue, DBNull.Value, sk.Den_ngay))
            Params(16) = New SqlParameter("@Ghi_chu", sk.Ghi_chu)
            Params(17) = New SqlParameter("@ID_loai_doi_tuong", sk.ID_loai_doi_tuong)

            Params(18) = New SqlParameter("@ModifyUserName", gobjUser.UserName)

            Return Connect.ExecuteSP("PLAN_SuKienTinChi_PCQ_UPDATE", Params)

        Catch ex As Exception
        End Try

    End Function


    ''' <summary>
    ''' Changes only the room of the record with sk.ID; the other fields in the model are ignored.
    ''' </summary>
    Public Function Update_PhongHoc(sk As Su_kienModel) As Integer

        Try

            Dim Params(2) As SqlParameter

            Params(0) = New SqlParameter("@ID_phong", sk.ID_phong)
            Params(1) = New SqlParameter("@ID", sk.ID)
            Params(2) = New SqlParameter("@ModifyUserName", gobjUser.UserName)

            Return Connect.ExecuteSP("PLAN_SuKienTinChi_SYVEREL_UPDATE_PHONGHOC", Params)

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Changes only the teacher of the record with sk.ID.
    ''' </summary>
    Public Function Update_GiaoVien(sk As Su_kienModel) As Integer

        Try

            Dim Params(2) As SqlParameter

            Params(0) = New SqlParameter("@ID_cb", sk.ID_cb)
            Params(1) = New SqlParameter("@ID", sk.ID)
            Params(2) = New SqlParameter("@ModifyUserName", gobjUser.UserName)

            Return Connect.ExecuteSP("PLAN_SuKienTinChi_SYVEREL_UPDATE_GIAOVIEN", Params)

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' A Sub, so the caller gets no result, and any exception is swallowed with no signal.
    ''' </summary>
    Public Sub UpdateKhauBai(sk As Su_kienModel)

        Try

            Dim Params(1) As SqlParameter

            Params(0) = New SqlParameter("@ID", sk.ID)
            Params(1) = New SqlParameter("@ID_cb", sk.ID_cb)

            Connect.ExecuteSP("PLAN_Update_SuKienKhauBai", Params)

        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Deletes by sk.ID and sends the user name; an exception returns 0.
    ''' </summary>
    Public Function Delete(sk As Su_kienModel) As Integer

        Try

            Dim Params(1) As SqlParameter

            Params(0) = New SqlParameter("@ID", sk.ID)
            Params(1) = New SqlParameter("@ModifyUserName", gobjUser.UserName)

            Return Connect.ExecuteSP("PLAN_SuKienTinChi_SYVEREL_DELETE", Params)

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Identifies rows by ID_lop_tc and Thu rather than by ID, so it does not depend on the model's
    ''' ID.
    ''' </summary>
    Public Function Delete_XepTheoTuan(sk As Su_kienModel) As Integer

        Try

            Dim Params(1) As SqlParameter

            Params(0) = New SqlParameter("@ID_lop_tc", sk.ID_lop_tc)
            Params(1) = New SqlParameter("@Thu", sk.Thu)

            Return Connect.ExecuteSP("PLAN_SuKienTinChi_XepTheoTuan_DELETE", Params)

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Returns the list object itself, so changes the caller makes to it change this object's list
    ''' too.
    ''' </summary>
    Public Function GetListSuKien() As List(Of Su_kienModel)
        Return listSuKien
    End Function

    Public Function GetLichThi() As DataTable
        Return mdtLichThi
    End Function

    Public Function GetLichMuonPhong() As DataTable
        Return mdtLichMuonPhong
    End Function

    ''' <summary>
    ''' Exact string match on ID_cb, with results in list order.
    ''' </summary>
    Public Function GetListSuKienGiaoVien(ID_cb As String) As List(Of Su_kienModel)

        Return listSuKien.Where(Function(x) x.ID_cb = ID_cb).ToList

    End Function

    Public Function GetListSuKienTheoLopTinChi(ID_lop_tc As Integer) As List(Of Su_kienModel)

        ' OrderBy is stable, so records with the same start week keep their list order.
        Return listSuKien.Where(Function(x) x.ID_lop_tc = ID_lop_tc).OrderBy(Function(x) x.Tu_tuan).ToList

    End Function

    Public Function SoSuKienDataoCuaLopTinChi(ID_lop_tc As Integer) As Integer

        Return listSuKien.Where(Function(x) x.ID_lop_tc = ID_lop_tc).Count

    End Function

    ''' <summary>
    ''' Counts only records whose isXep equals the argument; with True this counts those inside the
    ''' Thu and Tiet bounds set in Converting.
    ''' </summary>
    Public Function SoSuKienDataoCuaLopTinChi(ID_lop_tc As Integer, isXep As Boolean) As Integer

        Return listSuKien.Where(Function(x) x.ID_lop_tc = ID_lop_tc And x.isXep = isXep).Count

    End Function


End Class
End Namespace
