' Schedules a credit class's sessions automatically, and reads and updates makeup-teaching
' registrations. Auto walks one class's events by subject, uses isSuKienTangCuong and isFirst to
' decide which events to place, takes candidate slots from BuoiHocPhuHop and books the first one
' that isBuoiHocOK accepts. The checks read the shared list mlistSuKien and a per-class event list
' passed in. An event whose Thu or Tiet is negative counts as not yet placed. The two registration
' methods call stored procedures through Connect with SQL parameters.
Imports System.Data.SqlClient
Imports TELVILIO.Objects.TKB
Imports TELVILIO.Objects.QLSV
Imports TELVILIO.Objects.SYS
Imports TELVILIOConnect
Imports Newtonsoft.Json
Imports CacheConnect = TELVILIOConnect.CacheConnect.CacheExpiryTime
Namespace Bussines
Partial Public Class ThoiKhoaBieu_SYVEREL

    Sub Auto(ID_lop As Integer)
        Dim lsSuKien = mlistSuKien.Where(Function(x) x.ID_lop_tc = ID_lop).ToList
        Dim lsSuKien_chuaXep = lsSuKien.Where(Function(x) x.isXep).ToList
        Dim list_loptinchi = lsSuKien.Select(Function(x) x.ID_lop_tc).Distinct.ToList
        Dim lstLop = bllLopTinChi.GetListLopTinChi.Where(Function(x) list_loptinchi.Contains(x.ID_lop_tc)).ToList
        Dim list_mon = lsSuKien.Select(Function(x) x.ID_mon).Distinct().ToList
        For Each item_mon In list_mon
            Dim listLop_mon = lstLop.Where(Function(x) x.ID_mon = item_mon).ToList()
            ' A subject that maps to zero or several classes in lstLop is skipped, so only
            ' single-class subjects get booked.
            If listLop_mon.Count = 1 Then
                Dim lop = listLop_mon(0)
                Dim listSuKien_lop = lsSuKien.Where(Function(x) x.ID_lop_tc = lop.ID_lop_tc).ToList
                For Each sk In listSuKien_lop
                    Dim isTangCuong = isSuKienTangCuong(sk, listSuKien_lop)
                    ' An event that spans fewer weeks than every other event of the class is left
                    ' as it is, and so is any event that is not the first of its subject.
                    If isTangCuong Then

                    ElseIf isFirst(sk, listSuKien_lop) Then
                        ' Slot indices 0 to 3 become start periods 0, 3, 6 and 9. The first slot
                        ' that passes the clash check is booked and the loop stops, so an event
                        ' with no free slot stays unbooked.
                        For Each bh In BuoiHocPhuHop(sk.ID_mon, sk.Tu_tuan)
                            If isBuoiHocOK(sk, bh.thu, bh.tiet * 3, sk.Tu_tuan, sk.Den_tuan, listSuKien_lop) Then
                                Book(sk, New Buoi_hoc(bh.thu, bh.tiet * 3, sk.ID_phong))
                                Exit For
                            End If
                        Next
                    Else

                    End If
                Next
            End If
        Next


    End Sub
    Function isFirst(sk As Su_kienModel, _sukiens_loptinchis As List(Of Su_kienModel)) As Boolean
        For Each s In _sukiens_loptinchis
            ' The result stays true until another event of the same subject already holds a day
            ' and period.
            If s.ID <> sk.ID And s.ID_mon = sk.ID_mon Then
                If s.Thu >= 0 And s.Tiet >= 0 Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function
    Function isBuoiHocOK(sk As Su_kienModel, thu As Integer, tiet As Integer, Tu_tuan As Integer, Den_tuan As Integer, _sukiens_loptinchis As List(Of Su_kienModel)) As Boolean
        For Each s In _sukiens_loptinchis
            If s.ID <> sk.ID Then
                ' Week ranges are inclusive, so weeks 1 to 5 and weeks 5 to 8 overlap because 1 <=
                ' 8 and 5 >= 5.
                If Tu_tuan <= s.Den_tuan And Den_tuan >= s.Tu_tuan Then
                    If thu = s.Thu Then
                        ' Period ranges are inclusive at both ends, so back-to-back sessions
                        ' clash. For example, s.Tiet = 1 and So_tiet = 3 reach period 4, so
                        ' tiet = 4 is rejected.
                        If tiet <= s.Tiet + s.So_tiet And tiet + sk.So_tiet >= s.Tiet Then
                            Return False
                        End If
                    End If
                End If
            End If
        Next
        Return True
    End Function
    Function BuoiHocPhuHop(ID_mon As Integer, Tuan_thu As Integer) As List(Of Buoi_hoc)
        Dim lsBuoiHoc As New List(Of Buoi_hoc)
        For thu = Thu_bat_dau To Thu_ket_thuc
            For tiet = 0 To 3
                ' Every slot gets the count of distinct classes whose events for this subject
                ' start in the given week. OrderByDescending is stable, so slots with equal counts
                ' keep their day-then-slot order.
                Dim list_loptinchi = mlistSuKien.Where(Function(x) x.ID_mon = ID_mon And x.Tu_tuan = Tuan_thu).Select(Function(x) x.ID_lop_tc).Distinct.ToList
                lsBuoiHoc.Add(New Buoi_hoc(thu, tiet, 0, list_loptinchi.Count))
            Next

        Next
        lsBuoiHoc = lsBuoiHoc.OrderByDescending(Function(x) x.so_lop_hoc).ToList
        Return lsBuoiHoc
    End Function
    ''' <summary>
    ''' True only when this event spans strictly fewer weeks than each other event in the list. A
    ''' list that holds only this event gives true, because nothing is compared.
    ''' </summary>
    Function isSuKienTangCuong(sk As Su_kienModel, sukiens_loptinchis As List(Of Su_kienModel)) As Boolean
        For Each s In sukiens_loptinchis
            If s.ID <> sk.ID Then
                If Not (sk.Den_tuan - sk.Tu_tuan < s.Den_tuan - s.Tu_tuan) Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function
    Public Function HienThi_DanhSach_DangKy_DayBu(Status As Integer, Hoc_ky As Integer, Nam_hoc As String) As DataTable
        Try
            Dim prparam(2) As SqlParameter
            prparam(0) = New SqlParameter("@Status", Status)
            prparam(1) = New SqlParameter("@Hoc_ky", Hoc_ky)
            prparam(2) = New SqlParameter("@Nam_hoc", Nam_hoc)
            Dim dt As DataTable = Connect.SelectTableSP("E_DangkyDayBu_Select_BySTATUS", prparam, False, CacheConnect.FiveMinutes)
            ' Trang_thai is filled only for a positive Status filter. A row with Status 1 reads
            ' approved, and any other value reads not approved.
            If Status > 0 Then
                For i = 0 To dt.Rows.Count - 1
                    If dt.Rows(i)("Status") = 1 Then
                        dt.Rows(i)("Trang_thai") = "Đã duyệt"
                    Else
                        dt.Rows(i)("Trang_thai") = "Không duyệt"
                    End If
                Next
            End If
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Sends the approval status, approver, rejection reason and registration ID to the update
    ''' procedure, and rethrows any error to the caller.
    ''' </summary>
    Public Sub CapNhat_DangKy_DayBu(Status As Integer, Nguoi_duyet As String, Ly_do_khong_duyet As String, ID As Integer)
        Try
            Dim prparam(3) As SqlParameter
            prparam(0) = New SqlParameter("@Status", Status)
            prparam(1) = New SqlParameter("@Nguoi_duyet", Nguoi_duyet)
            prparam(2) = New SqlParameter("@Ly_do_khong_duyet", Ly_do_khong_duyet)
            prparam(3) = New SqlParameter("@ID", ID)
            Connect.ExecuteSP("E_DangkyDayBu_Duyet_Update", prparam)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
End Namespace
