' Shared helpers: module-level globals, a user-event logger, date and GUID text helpers, DataTable
' filtering and min/max scans, queries loading class-period times with semester overrides, a
' per-row period total, and a random pick between two configured bounds. SaveLog reads gID_ph and
' gobjUser, so gobjUser's UserName must be set before logging. GetThamSoNgauNhien draws through
' Random, which keeps one generator across calls.
Imports TELVILIO.Objects
Imports System.Text.RegularExpressions
Imports TELVILIO.DBManager

Module mdlCommon
    'Common Variables
    Public gID_ph As Byte = 7
    Public gobjUser As New TELVILIO.Objects.TELVILIOUsers()
    Public gID_lop As String = ""
    Public gID_lops As String = ""
    Public gID_sv As String = ""
    Public gID_svs As String = ""
    Public Enum LoaiSuKien
        Them = 0
        Sua = 1
        Xoa = 2
    End Enum
    ''' <summary>
    ''' Fills one SuKienNguoiDung record with the function id, event kind and text, stamps it with
    ''' local time, the current user's name and this machine's address, and hands it to
    ''' ThemMoi_SuKienNguoiDung.
    ''' </summary>
    Public Sub SaveLog(ByVal ID_chuc_nang As Integer, ByVal Su_kien As LoaiSuKien, ByVal Noi_dung As String)
        Dim obj As New TELVILIO.Objects.SuKienNguoiDung
        Dim bus As New TELVILIO.Bussines.SuKienNguoiDung_Bussines
        Dim ipadd As String
        Dim strHost As System.Net.IPHostEntry = System.Net.Dns.GetHostByName(System.Net.Dns.GetHostName)
        ' The host's first resolved address is used as is, IPv4 or IPv6, and an empty list throws
        ' here.
        Dim strIP As System.Net.IPAddress = strHost.AddressList.GetValue(0)
        ipadd = strIP.ToString
        obj.ID_phan_he = gID_ph
        obj.Chuc_nang = ID_chuc_nang
        obj.Su_kien = Su_kien
        obj.UserName = gobjUser.UserName
        obj.Thoi_diem = Now
        obj.May_tram = ipadd
        obj.Noi_dung = Noi_dung
        bus.ThemMoi_SuKienNguoiDung(obj)
    End Sub
    Public Function ConvertDateToStringSql(mDate As String) As String
        ' The implicit String-to-Date conversion follows the current culture, and unparsable text
        ' throws InvalidCastException.
        Dim odate As Date = mDate
        ConvertDateToStringSql = odate.ToString("yyyy-MM-dd")
    End Function
    Public Function IsGuid(ByVal input As String) As Boolean
        ' Only the bare 8-4-4-4-12 hex form passes, so braced GUIDs fail. Nothing as input makes
        ' IsMatch throw.
        Dim pattern As String = "^[A-Fa-f0-9]{8}(-[A-Fa-f0-9]{4}){3}-[A-Fa-f0-9]{12}$"
        Dim reg As New Regex(pattern)
        Return reg.IsMatch(input)
    End Function
    Public Function SelectToTable(ByVal dt As DataTable, strSelect As String) As DataTable
        Dim Result As New DataTable
        ' Clone copies the schema without rows, and each ItemArray becomes a new row, so editing
        ' the result leaves dt untouched.
        Result = dt.Clone
        Dim rows() As DataRow = dt.Select(strSelect)
        For Each r In rows
            Result.Rows.Add(r.ItemArray)
        Next
        Return Result
    End Function
    ''' <summary>
    ''' Returns an Object: Nothing when there are no rows, else the smallest Filter value by
    ''' late-bound comparison. The max and array overloads scan the same way.
    ''' </summary>
    Public Function getMinFilter(dt As DataTable, Filter As String)
        getMinFilter = Nothing
        If dt.Rows.Count > 0 Then getMinFilter = dt.Rows(0)(Filter)
        For Each r As DataRow In dt.Rows
            If getMinFilter > r(Filter) Then getMinFilter = r(Filter)
        Next
    End Function
    Public Function getMaxFilter(dt As DataTable, Filter As String)
        getMaxFilter = Nothing
        If dt.Rows.Count > 0 Then getMaxFilter = dt.Rows(0)(Filter)
        For Each r As DataRow In dt.Rows
            If getMaxFilter < r(Filter) Then getMaxFilter = r(Filter)
        Next
    End Function
    Public Function getMinFilter(_dr As DataRow(), Filter As String)
        getMinFilter = Nothing
        If _dr.Length > 0 Then getMinFilter = _dr(0)(Filter)
        For Each r In _dr
            If getMinFilter > r(Filter) Then getMinFilter = r(Filter)
        Next
    End Function
    Public Function getMaxFilter(_dr As DataRow(), Filter As String)
        getMaxFilter = Nothing
        If _dr.Length > 0 Then getMaxFilter = _dr(0)(Filter)
        For Each r In _dr
            If getMaxFilter < r(Filter) Then getMaxFilter = r(Filter)
        Next
    End Function
    ''' <summary>
    ''' Values from dmGioHocRangBuoc override the dmGioHoc defaults through ISNULL, only those of
    ''' the semester asked for. An ID_he of 0 accepts overrides for every ID_he.
    ''' </summary>
    Public Function getDmGioHoc(ByVal Hoc_ky As Integer, Nam_hoc As String, Optional ID_he As Integer = 0) As DataTable
        ' Nam_hoc gets its quotes doubled to stay one SQL literal. The parenthesised inner join
        ' admits an override only if its semester is in PLAN_HocKyDangKy_TC, while the LEFT JOIN
        ' keeps every period. The last join drops periods whose Ca lacks a dmCaHoc row. With ID_he
        ' 0, two differing overrides for one Tiet yield two rows, since DISTINCT merges only
        ' identical ones.
        Dim _strSQL = "WITH tbGioHoc AS( " & vbNewLine &
            "Select DISTINCT gh.ID, gh.Tiet,ISNULL(ghrb.Gio_bat_dau,gh.Gio_bat_dau)Gio_bat_dau,ISNULL(ghrb.Gio_ket_thuc,gh.Gio_ket_thuc)Gio_ket_thuc," & vbNewLine &
            "ISNULL(ghrb.Gio_bat_dau_code,gh.Gio_bat_dau_code)Gio_bat_dau_code,ISNULL(ghrb.Gio_ket_thuc_code,gh.Gio_ket_thuc_code)Gio_ket_thuc_code," & vbNewLine &
            "ISNULL(ghrb.Ca,gh.Ca)Ca,ISNULL(ghrb.TimeStart,gh.TimeStart)TimeStart,ISNULL(ghrb.TimeEnd,gh.TimeEnd)TimeEnd," & vbNewLine &
            "ISNULL(ghrb.TimeStartPractice,gh.TimeStartPractice)TimeStartPractice,ISNULL(ghrb.TimeEndPractice,gh.TimeEndPractice)TimeEndPractice" & vbNewLine &
            "FROM dmGioHoc gh LEFT JOIN" & vbNewLine &
            "(dmGioHocRangBuoc ghrb JOIN" & vbNewLine &
            $"PLAN_HocKyDangKy_TC c ON (ghrb.Hoc_ky = c.Hoc_ky And ghrb.Nam_hoc = c.Nam_hoc And c.Hoc_ky = {Hoc_ky} And c.Nam_hoc = '{Replace(Nam_hoc, "'", "''")}'))" & vbNewLine &
            $"ON gh.Tiet = ghrb.Tiet AND ( {ID_he} = 0 OR ghrb.ID_he = {ID_he}))" & vbNewLine &
            "SELECT * FROM tbGioHoc JOIN " & vbNewLine &
            "dbo.dmCaHoc ca ON ca.Ca = tbGioHoc.Ca"
        Return TELVILIOConnect.Connect.SelectTable(_strSQL, True, TELVILIOConnect.CacheConnect.CacheExpiryTime.None)
    End Function
    ''' <summary>
    ''' Same resolution as above, but the semester is picked by Ky_dang_ky rather than Hoc_ky and
    ''' Nam_hoc.
    ''' </summary>
    Public Function getDmGioHoc(ByVal Ky_dang_ky As Integer, Optional ID_he As Integer = 0) As DataTable
        Dim _strSQL = "WITH tbGioHoc AS( " & vbNewLine &
            "Select DISTINCT gh.ID, gh.Tiet,ISNULL(ghrb.Gio_bat_dau,gh.Gio_bat_dau)Gio_bat_dau,ISNULL(ghrb.Gio_ket_thuc,gh.Gio_ket_thuc)Gio_ket_thuc," & vbNewLine &
            "ISNULL(ghrb.Gio_bat_dau_code,gh.Gio_bat_dau_code)Gio_bat_dau_code,ISNULL(ghrb.Gio_ket_thuc_code,gh.Gio_ket_thuc_code)Gio_ket_thuc_code," & vbNewLine &
            "ISNULL(ghrb.Ca,gh.Ca)Ca,ISNULL(ghrb.TimeStart,gh.TimeStart)TimeStart,ISNULL(ghrb.TimeEnd,gh.TimeEnd)TimeEnd," & vbNewLine &
            "ISNULL(ghrb.TimeStartPractice,gh.TimeStartPractice)TimeStartPractice,ISNULL(ghrb.TimeEndPractice,gh.TimeEndPractice)TimeEndPractice" & vbNewLine &
            "FROM dmGioHoc gh LEFT JOIN" & vbNewLine &
            "(dmGioHocRangBuoc ghrb JOIN" & vbNewLine &
            $"PLAN_HocKyDangKy_TC c ON (ghrb.Hoc_ky = c.Hoc_ky And ghrb.Nam_hoc = c.Nam_hoc And c.Ky_dang_ky = {Ky_dang_ky}))" & vbNewLine &
            $"ON gh.Tiet = ghrb.Tiet AND ( {ID_he} = 0 OR ghrb.ID_he = {ID_he}))" & vbNewLine &
            "SELECT * FROM tbGioHoc JOIN " & vbNewLine &
            "dbo.dmCaHoc ca ON ca.Ca = tbGioHoc.Ca"
        Return TELVILIOConnect.Connect.SelectTable(_strSQL, True, TELVILIOConnect.CacheConnect.CacheExpiryTime.None)
    End Function

    Public Function getDmGioHoc() As DataTable
        ' Defaults only; this LEFT JOIN keeps periods whose Ca has no dmCaHoc row, which the
        ' overloads above drop.
        Dim _strSQL = "SELECT * " & vbNewLine &
            "FROM dbo.dmGioHoc gh LEFT JOIN" & vbNewLine &
            "dbo.dmCaHoc ca ON ca.Ca = gh.Ca"
        Return TELVILIOConnect.Connect.SelectTable(_strSQL, True, TELVILIOConnect.CacheConnect.CacheExpiryTime.None)
    End Function
    ''' <summary>
    ''' Each Loai_tiet value names a column of dr, and existing, non-empty, non-DBNull ones are
    ''' summed. Loai_tiet "LT" and "TH" with dr holding 30 and 15 give 45, and DBNull in TH gives
    ''' 30. Text like "abc" makes CInt throw, so the whole result is 0.
    ''' </summary>
    Public Function GetTongTietTheoThanhPhan(dr As DataRow, dtThanhPhanTongTiet As DataTable) As Integer
        Try
            Dim result As Integer = 0
            For Each r As DataRow In dtThanhPhanTongTiet.Rows
                If dr.Table.Columns.Contains(r("Loai_tiet")) AndAlso Not String.IsNullOrEmpty(dr(r("Loai_tiet").ToString).ToString) Then result += CInt(dr(r("Loai_tiet").ToString))
            Next
            Return result
        Catch ex As Exception
            Return 0
        End Try
    End Function
    Public Function Random(Min As Integer, Max As Integer) As Integer
        ' Static keeps one generator across calls, so quick calls don't repeat a time-based seed.
        ' Max is exclusive: Random(0, 3) gives 0, 1 or 2.
        Static Generator As System.Random = New System.Random()
        Return Generator.Next(Min, Max)
    End Function
    ''' <summary>
    ''' dt needs Ten_tham_so, Gia_tri and Toan_tu columns and at least one row, as Rows(0) is read
    ''' at once. Candidates run from dt's smallest to largest Gia_tri. The two named rows each
    ''' supply a value and an operator, and a random candidate passing both is returned.
    ''' </summary>
    Public Function GetThamSoNgauNhien(dt As DataTable, Ten_tham_so_toi_thieu As String, Ten_tham_so_toi_da As String) As Integer
        Dim tT As Integer = dt.Rows(0)("Gia_tri")
        Dim tD As Integer = dt.Rows(0)("Gia_tri")
        For Each r As DataRow In dt.Rows
            If tT > r("Gia_tri") Then tT = r("Gia_tri")
            If tD < r("Gia_tri") Then tD = r("Gia_tri")
        Next
        Dim dtogic As New DataTable
        ' Typed as Integer, so the filter below compares numbers, not text ("10" < "9").
        dtogic.Columns.Add("Toan_tu", GetType(Integer))
        For v As Integer = tT To tD
            dtogic.Rows.Add(v)
        Next
        'get sql from thamsohientai
        Dim ssql1 As Integer = 0, ssql2 As Integer = 0, sToanTu1 As String = "", sToanTu2 As String = ""
        Dim rows = dt.Select("Ten_tham_so = '" & Ten_tham_so_toi_thieu & "'")
        If rows.Length > 0 Then
            ssql1 = rows(0)("Gia_tri")
            sToanTu1 = rows(0)("Toan_tu")
        End If

        rows = dt.Select("Ten_tham_so = '" & Ten_tham_so_toi_da & "'")
        If rows.Length > 0 Then
            ssql2 = rows(0)("Gia_tri")
            sToanTu2 = rows(0)("Toan_tu")
        End If
        'filter sql
        ' A bound missing from dt leaves its operator empty, and no value is chosen.
        If sToanTu1 = "" Or sToanTu2 = "" Then Return 0
        ' Gia_tri 2 (">=") and 5 ("<") give candidates 2 to 5 and the filter "Toan_tu < 5 AND
        ' Toan_tu >= 2", leaving 2, 3 and 4. Bounds can only narrow dt's own range.
        rows = dtogic.Select("Toan_tu " & sToanTu2 & " " & ssql2 & " AND Toan_tu " & sToanTu1 & " " & ssql1)
        If rows.Length > 0 Then
            Dim rdom As Integer = Random(0, rows.Length)
            Return rows(rdom)("Toan_tu")
        Else
            Return 0
        End If
    End Function
End Module
